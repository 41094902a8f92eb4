' Builds a DataSet of pending sync data for one shop so it can be moved to another location.
' GenerateDataSetForSyncData first asks ExportDataMySQL for the sync records, tagging them with a
' timestamp-based export ID. It checks their SyncType values to decide which further exports to
' run (member, reward point history, prepaid card). Those exports add their tables to the same
' DataSet, and the tagged sync records are then deleted. Before the DataSet is returned, every
' DateTime column is set to Unspecified mode.
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Module TransferImportExportModule

    ''' <summary>
    ''' resultText names the step currently running. On failure it holds that step, the source shop
    ''' ID and the exception text before the exception is rethrown. On success it is reset to an
    ''' empty string.
    ''' </summary>
    Friend Function GenerateDataSetForSyncData(ByVal transConn As MySqlConnection, ByVal fromShopID As Integer, ByVal toShopID As Integer, _
                                               ByRef resultText As String) As DataSet

        resultText = ""

        Dim dsData As DataSet = New DataSet
        Dim syncExportID As String
        Dim dtAllTable As DataTable
        Dim dtRecordSync As DataTable
        Dim i As Integer

        Dim hasMemberRow As Boolean
        Dim hasRewardPointHistoryRow As Boolean
        Dim hasPrepaidCardHistoryRow As Boolean
        Dim hasStockProductRow As Boolean

        Try
            ' The export ID is the current time to the second in day-month-year-hour-minute-second
            ' order. The same ID is passed to every export call and to the final delete.
            syncExportID = ReplaceSuitableStringForSQL(Format(Now(), "ddMMyyyyHHmmss"))

            dtAllTable = New DataTable
            dsData = New DataSet
            dtRecordSync = New DataTable

            'Generate Synx Dataset (dsData) and the table list (dtAllTable)
            dsData = ExportDataMySQL.SyncData_ExportSyncData(GlobalVariable.manageDBUtil, transConn, syncExportID, dsData, fromShopID, dtRecordSync)

            'Check what data of table will be sync
            hasMemberRow = False
            hasRewardPointHistoryRow = False
            hasPrepaidCardHistoryRow = False
            hasStockProductRow = False
            ' Insert and Update types both trigger the member export. One matching row is enough
            ' to set a flag, so each export below runs at most once, however many rows share its
            ' type.
            For i = 0 To dtRecordSync.Rows.Count - 1
                Dim syncType As Object = dtRecordSync.Rows(i)("SyncType")

                If syncType = SyncFrontDataType.InsertData _
                    OrElse syncType = SyncFrontDataType.UpdateData Then
                    hasMemberRow = True

                ElseIf syncType = SyncFrontDataType.InsertWhenModifyData Then
                    hasRewardPointHistoryRow = True

                ElseIf syncType = SyncFrontDataType.InsertPrepaidCardInfo Then
                    hasPrepaidCardHistoryRow = True

                ElseIf syncType = 4 Then
                    hasStockProductRow = True
                End If
            Next

            If hasMemberRow Then
                'Sync Member Data 
                resultText = "Sync Member Data"
                dsData = ExportDataMySQL.ExportMemberSet(GlobalVariable.manageDBUtil, transConn, dsData, dtAllTable, fromShopID, 0, "", "", _
                                                         False, ManageDataTypeMode.NormalMode, syncExportID, True)


            End If

            If hasRewardPointHistoryRow Then
                'Sync RewardPointHistory Data
                resultText = "Sync Reward Point History"
                dsData = ExportDataMySQL.ExportRewardPointHistory(GlobalVariable.manageDBUtil, transConn, "", "", _
                               fromShopID, 0, dsData, AccessMode.Shop, ManageDataTypeMode.NormalMode, dtAllTable, syncExportID, True)

            End If

            If hasPrepaidCardHistoryRow Then
                'Sync PrepaidcardHitory Data
                resultText = "Sync Prepaid Card Info and History"
                dsData = ExportDataMySQL.ExportPrepaidCardInfoAndHistory(GlobalVariable.manageDBUtil, transConn, "", "", _
                               fromShopID, 0, dsData, dtAllTable, AccessMode.ShopGroup, ManageDataTypeMode.NormalMode, syncExportID, True)

            End If

            'Delete data record to be sync already
            ExportDataMySQL.SyncData_DeleteDataFromSyncDataForExport(GlobalVariable.manageDBUtil, transConn, syncExportID)

            ' This runs after all exports so it also covers tables those calls added to the
            ' DataSet.
            SetDateTimeModeForTimeZoneInDataTable(dsData)

        Catch ex As Exception
            resultText = resultText & _
                " (FromShopID = " & fromShopID & ") : " & ex.ToString
            Throw ex
        End Try

        'Success
        resultText = ""
        Return dsData
    End Function


    Private Sub SetDateTimeModeForTimeZoneInDataTable(ByRef dsData As DataSet)
        Dim i As Integer
        Dim k As Integer

        Try
            For k = 0 To dsData.Tables.Count - 1
                For i = 0 To dsData.Tables(k).Columns.Count - 1
                    ' The type name is compared case-insensitively, and only DateTime columns are
                    ' changed. In Unspecified mode, values are serialized without a time-zone
                    ' offset, so a reader in another zone does not shift them.
                    If UCase(dsData.Tables(k).Columns(i).DataType.FullName) = UCase("System.DateTime") Then
                        dsData.Tables(k).Columns(i).DateTimeMode = DataSetDateTime.Unspecified
                    End If
                Next

            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Module
