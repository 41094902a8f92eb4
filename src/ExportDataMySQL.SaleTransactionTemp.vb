' Builds scratch tables, suffixed with LoginComputerID, that list which sale, deposit and
' credit-money transactions an export run should carry, and removes them again afterwards.
' CreateSaleTransactionTemp first turns the export mode and date arguments into SQL WHERE
' fragments. It then recreates ExportSaleTransaction, ExportSaleEndDayDetail and
' ExportCMTransaction and fills them from OrderTransaction, DepositTransaction,
' PickTransactionDetail and PayByCreditMoney. In already-export-bit mode, rows are chosen by
' AlreadyExportToHQ or AlreadySyncData flags; otherwise they are chosen by a date range.
' DropSaleTransactionTemp drops the same three tables.
Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Data
Imports ComponentAce.Compression.ZipForge
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports System.IO.Compression

Partial Public Class ExportDataMySQL

    ''' <summary>
    ''' Fills the scratch tables for one shop (fromShopID), optionally limited to one
    ''' CloseComputerID when exportOnlyComID is above zero. exportFromDate and exportToDate are
    ''' pasted into SQL as they are, so they must already be MySQL date literals. In
    ''' TransferSyncDataBetweenDBMode with flag mode, both are overwritten with the range actually
    ''' selected.
    ''' </summary>
    Public Shared Function CreateSaleTransactionTemp(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                     ByRef exportFromDate As String, ByRef exportToDate As String, _
                                                     ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal exportOnlyComID As Integer, _
                                                     ByVal manageDataType As ManageDataTypeMode, _
                                                     ByVal exportDataFromAlreadyExportBit As Boolean, _
                                                     ByVal dtAllTable As System.Data.DataTable) As Integer
        Dim strSQL As String
        Dim dtSaleTrTemp As New DataTable, i As Integer

        Dim whereSaleTrDate As String = ""
        Dim whereCMTrDate As String = ""
        Dim whereDepositTrDate As String = ""
        Dim myLastTransDate As Date
        Dim useAlreadyExportBit As Boolean = exportDataFromAlreadyExportBit

        ' AutoExportToHQ always selects by the AlreadyExportToHQ flag, whatever
        ' exportDataFromAlreadyExportBit says.
        Select Case manageDataType
            Case ManageDataTypeMode.AutoExportToHQ
                useAlreadyExportBit = True
        End Select

        ' The credit-money fragment stays empty in flag mode because ExportCMTransaction is filled
        ' only in date mode.
        If useAlreadyExportBit = True Then
            whereSaleTrDate = " AND AlreadyExportToHQ = 0 "
            whereCMTrDate = ""
            whereDepositTrDate = " AND AlreadyExportToHQ = 0 "
        Else
            ' With no dates given, the range starts at the last transfer date. A row qualifies
            ' when either its update timestamp or its sale or pay date is on or after that point.
            If exportFromDate = "" And exportToDate = "" Then
                myLastTransDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, NormalImportDataMode.DataFromAnotherShopInSystem, manageDataType)
                whereSaleTrDate = " AND " & _
                                    "(ot.UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(myLastTransDate) & _
                                    " OR  ot.SaleDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(myLastTransDate) & ") "
                whereCMTrDate = " AND " & _
                                    "(UpdateDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(myLastTransDate) & _
                                    " OR  PayDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(myLastTransDate) & ") "

            Else
                ' Each supplied bound applies both to UpdateDate and to the sale or pay date. The
                ' two sides are joined by OR below.
                Dim WhereDateForUpdateDate As String = ""
                whereSaleTrDate = ""
                whereCMTrDate = ""
                If exportFromDate <> "" Then
                    WhereDateForUpdateDate = " (UpdateDate >= " & exportFromDate & ") "
                    whereSaleTrDate = " (ot.SaleDate >= " & exportFromDate & ") "
                    whereCMTrDate = " (PayDate >= " & exportFromDate & ") "
                End If
                If exportToDate <> "" Then
                    If WhereDateForUpdateDate <> "" Then
                        WhereDateForUpdateDate = WhereDateForUpdateDate & " AND "
                    End If

                    If whereSaleTrDate <> "" Then
                        whereSaleTrDate = whereSaleTrDate & " AND "
                    End If

                    If whereCMTrDate <> "" Then
                        whereCMTrDate = whereCMTrDate & " AND "
                    End If

                    WhereDateForUpdateDate = WhereDateForUpdateDate & " (UpdateDate <= " & exportToDate & ") "
                    whereSaleTrDate = whereSaleTrDate & " (ot.SaleDate <= " & exportToDate & ") "
                    whereCMTrDate = whereCMTrDate & " (PayDate <= " & exportToDate & ") "
                End If
                If whereSaleTrDate = "" Then
                    WhereDateForUpdateDate = " (UpdateDate Is NOT NULL)) "
                    whereSaleTrDate = " (ot.SaleDate Is NOT NULL)) "
                    whereCMTrDate = " (PayDate Is NOT NULL)) "
                End If
                ' With both dates F and T, the sale fragment becomes " AND ( (UpdateDate >= F) AND
                ' (UpdateDate <= T) OR (ot.SaleDate >= F) AND (ot.SaleDate <= T)) ". AND binds
                ' tighter than OR, so a row passes if either column falls in the range.
                whereSaleTrDate = " AND ( " & WhereDateForUpdateDate & " OR " & whereSaleTrDate & ") "
                whereCMTrDate = " AND ( " & WhereDateForUpdateDate & " OR " & whereCMTrDate & ") "
            End If
            ' Replace starts at position 1 and swaps every "SaleDate" for "DepositDate". The same
            ' fragment then fits DepositTransaction, which is also aliased ot. "UpdateDate" does
            ' not contain that text, so it is kept.
            whereDepositTrDate = Replace(whereSaleTrDate, "SaleDate", "DepositDate", 1)
        End If


        ' Dropping before creating makes each run start from an empty table rather than adding to
        ' rows from an earlier run.
        strSQL = "Drop Table If Exists ExportSaleTransaction" & LoginComputerID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists ExportSaleTransaction" & LoginComputerID & " (TransactionID int Not Null, ComputerID int Not Null, SaleDate datetime NULL, ShopID int NOT NULL, CloseComputerID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists ExportSaleEndDayDetail" & LoginComputerID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Create Table If Not Exists ExportSaleEndDayDetail" & LoginComputerID & " (SaleDate datetime NULL, SessionDate datetime NULL, IsEndDay tinyint); "
        dbUtil.sqlExecute(strSQL, objCnn)

        If useAlreadyExportBit = True Then
            If manageDataType <> ManageDataTypeMode.SyncPickTransactionData Then
                If AutoExportDataToHQIncludeSaleData = True Then
                    ' This setting decides whether orders on ended days are reset to 0 so they are
                    ' sent again, or marked 1 so they are skipped.
                    Dim exportSaleDataAlreadyExportToHQ0ToWebService As Boolean = IsExportSaleDataOnlyAlreadyExportToHQIs0ToWebService(dbUtil, objCnn)

                    myLastTransDate = GetLastestTransferDataDate(dbUtil, objCnn, fromShopID, toShopID, NormalImportDataMode.AllDataMode, manageDataType)
                    ' Collects the ended days that still hold unexported orders. The UNION adds
                    ' every ended session day since the last transfer. Both halves are limited to
                    ' the shop through ProductLevelID.
                    strSQL = "Select Distinct ot.SaleDate From OrderTransaction ot, SessionEndDayDetail s Where ot.SaleDate = s.SessionDate AND ot.ShopID = s.ProductLevelID AND s.IsEndDay = 1 AND  ot.AlreadyExportToHQ = 0 AND ot.ShopID = " & fromShopID & _
                             " UNION Select SessionDate as SaleDate From SessionEndDayDetail Where IsEndDay = 1 AND ProductLevelID = " & fromShopID & " AND SessionDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(myLastTransDate) & "  Order By SaleDate "

                    Dim dtSaleEndDay As DataTable = dbUtil.List(strSQL, objCnn)
                    Dim logText As String = strSQL
                    WriteDataToLogFile(logText, "", objCnn.ServerThread, 0)

                    ' Each selected day is updated as a whole, so every order of that shop and
                    ' date gets the same flag value.
                    For i = 0 To dtSaleEndDay.Rows.Count - 1
                        If exportSaleDataAlreadyExportToHQ0ToWebService = False Then
                            logText = "Set AlreadyExportToHQ = 0 For All Transaction In ShopID = " & fromShopID & " AND SaleDate = " & Format(dtSaleEndDay.Rows(i).Item("SaleDate"), "dd-MM-yyyy")
                            WriteDataToLogFile(logText, "", objCnn.ServerThread, 0)
                            strSQL = "Update OrderTransaction Set AlreadyExportToHQ = 0 Where ShopID = " & fromShopID & " AND SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(CDate(dtSaleEndDay.Rows(i).Item("SaleDate")))
                        Else
                            logText = "Set AlreadyExportToHQ = 1 For All Transaction In ShopID = " & fromShopID & " AND SaleDate = " & Format(dtSaleEndDay.Rows(i).Item("SaleDate"), "dd-MM-yyyy") & " For EndDay = 1"
                            WriteDataToLogFile(logText, "", objCnn.ServerThread, 0)
                            strSQL = "Update OrderTransaction Set AlreadyExportToHQ = 1 Where ShopID = " & fromShopID & " AND SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(CDate(dtSaleEndDay.Rows(i).Item("SaleDate")))
                        End If
                        dbUtil.sqlExecute(strSQL, objCnn)
                    Next
                End If

                ' Counts unexported orders per sale date, earliest first, so row 0 is the oldest
                ' pending day.
                strSQL = " Select SaleDate, Count(*) as NumRow From OrderTransaction  Where AlreadyExportToHQ = 0 AND ShopID = " & fromShopID
                If exportOnlyComID > 0 Then
                    strSQL = strSQL & " AND CloseComputerID = " & exportOnlyComID
                End If
                strSQL = strSQL & " Group By SaleDate  Order By SaleDate "
                dtSaleTrTemp = dbUtil.List(strSQL, objCnn)

                ' This picks the batch cap. If the oldest day has 350 rows, the cap is 200 when
                ' sale data is included, else 350. If it has 120 rows, the cap is 200.
                If dtSaleTrTemp.Rows.Count > 0 Then
                    If dtSaleTrTemp.Rows(0).Item("NumRow") > 200 Then
                        If AutoExportDataToHQIncludeSaleData = True Then
                            i = 200
                        Else
                            i = CInt(dtSaleTrTemp.Rows(0).Item("NumRow"))
                        End If

                    Else
                        i = 200
                    End If
                    ' In this branch whereSaleTrDate is " AND AlreadyExportToHQ = 0 ", so only
                    ' unexported orders are copied.
                    strSQL = "Insert INTO ExportSaleTransaction" & LoginComputerID & "(TransactionID, ComputerID, SaleDate, ShopID, CloseComputerID) Select TransactionID, ComputerID, SaleDate, ShopID, CloseComputerID From OrderTransaction ot Where ShopID = " & fromShopID & whereSaleTrDate
                    If exportOnlyComID > 0 Then
                        strSQL = strSQL & " AND CloseComputerID = " & exportOnlyComID
                    End If
                    'chèn thêm phần nộp tiền vào ngày bán
                    If IsTableExist(dtAllTable, "DepositOrderDetail") = False Then
                        ' Deposits are merged in only when dtAllTable has no DepositOrderDetail
                        ' table.
                        strSQL = strSQL & " UNION Select TransactionID, ComputerID, DepositDate as SaleDate, ShopID, CloseComputerID From DepositTransaction ot Where ShopID = " & fromShopID & whereDepositTrDate
                        If exportOnlyComID > 0 Then
                            strSQL = strSQL & " AND CloseComputerID = " & exportOnlyComID
                        End If
                    End If
                    ' ORDER BY and LIMIT apply to the whole UNION result. The cap therefore counts
                    ' orders and deposits together, taking the earliest dates first.
                    strSQL = strSQL & " Order by SaleDate , ShopID Limit 0, " & i
                    dbUtil.sqlExecute(strSQL, objCnn)
                End If
            Else
                ' truong hop hois soat giao dich neu toan bo thi <> skip. nguoc lai "Select ... FROM ...."

                strSQL = " Select SaleDate, Count(*) as NumRow From PickTransactionDetail  Where AlreadySyncData = 0 AND ProductLevelID = " & fromShopID
                If exportOnlyComID > 0 Then
                    strSQL = strSQL & " AND CloseComputerID = " & exportOnlyComID
                End If
                strSQL = strSQL & " Group By SaleDate  Order By SaleDate "
                dtSaleTrTemp = dbUtil.List(strSQL, objCnn)
                ' Pick rows are copied without any cap. ProductLevelID is stored in the ShopID
                ' column.
                If dtSaleTrTemp.Rows.Count > 0 Then
                    strSQL = "Insert INTO ExportSaleTransaction" & LoginComputerID & "(TransactionID, ComputerID, SaleDate, ShopID, CloseComputerID) Select TransactionID, ComputerID, SaleDate, ProductLevelID, CloseComputerID From PickTransactionDetail Where AlreadySyncData = 0 AND ProductLevelID = " & fromShopID
                    If exportOnlyComID > 0 Then
                        strSQL = strSQL & " AND CloseComputerID = " & exportOnlyComID
                    End If
                    strSQL = strSQL & " Order by SaleDate, ProductLevelID "
                    dbUtil.sqlExecute(strSQL, objCnn)
                End If


            End If

        Else
            ' In date mode, orders and deposits are inserted by separate statements with no row
            ' cap.
            If manageDataType <> ManageDataTypeMode.SyncPickTransactionData Then
                strSQL = "Insert INTO ExportSaleTransaction" & LoginComputerID & "(TransactionID, ComputerID, SaleDate, ShopID, CloseComputerID) Select TransactionID, ComputerID, SaleDate, ShopID, CloseComputerID From OrderTransaction ot Where ShopID = " & fromShopID & whereSaleTrDate
                If exportOnlyComID > 0 Then
                    strSQL = strSQL & " AND CloseComputerID = " & exportOnlyComID & " "
                End If
                dbUtil.sqlExecute(strSQL, objCnn)
                ' chèn thêm phần nộp tiền
                If IsTableExist(dtAllTable, "DepositOrderDetail") = False Then
                    strSQL = "Insert INTO ExportSaleTransaction" & LoginComputerID & "(TransactionID, ComputerID, SaleDate, ShopID, CloseComputerID) Select TransactionID, ComputerID, DepositDate as SaleDate, ShopID, CloseComputerID From DepositTransaction ot Where ShopID = " & fromShopID & whereDepositTrDate
                    If exportOnlyComID > 0 Then
                        strSQL = strSQL & " AND CloseComputerID = " & exportOnlyComID & " "
                    End If
                    dbUtil.sqlExecute(strSQL, objCnn)

                End If

            Else
                ' Joins orders to pick details on TransactionID and ComputerID. CloseComputerID is
                ' taken from the pick row, and the computer filter uses that column too.
                strSQL = "Insert INTO ExportSaleTransaction" & LoginComputerID & "(TransactionID, ComputerID, SaleDate, ShopID, CloseComputerID) Select ot.TransactionID, ot.ComputerID, ot.SaleDate, ot.ShopID, pt.CloseComputerID From OrderTransaction ot, PickTransactionDetail pt Where ot.TransactionID = pt.TransactionID AND ot.ComputerID = pt.ComputerID AND ot.ShopID = " & fromShopID & whereSaleTrDate
                If exportOnlyComID > 0 Then
                    strSQL = strSQL & " AND pt.CloseComputerID = " & exportOnlyComID & " "
                End If
                dbUtil.sqlExecute(strSQL, objCnn)
            End If

            ' Only date mode fills this table. The LEFT JOIN keeps sale dates with no matching
            ' session row, leaving SessionDate and IsEndDay as NULL.
            strSQL = "Insert INTO ExportSaleEndDayDetail" & LoginComputerID & "(SaleDate, SessionDate, IsEndDay) Select Distinct ot.SaleDate, sd.SessionDate, sd.IsEndDay From ExportSaleTransaction" & LoginComputerID & " ot LEFT OUTER JOIN SessionEndDayDetail sd ON  ot.ShopID = sd.ProductLevelID AND ot.SaleDate = sd.SessionDate "
            dbUtil.sqlExecute(strSQL, objCnn)
        End If

        strSQL = "Drop Table If Exists ExportCMTransaction" & LoginComputerID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Create Table If Not Exists ExportCMTransaction" & LoginComputerID & " (CMTransactionID int Not Null, CMComputerID int Not Null); "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Credit-money transactions are collected only in date mode, using the PayDate/UpdateDate
        ' fragment.
        If useAlreadyExportBit = False Then
            strSQL = "Insert INTO ExportCMTransaction" & LoginComputerID & " Select CMTransactionID, CMComputerID From PayByCreditMoney Where ShopID = " & fromShopID & whereCMTrDate
            dbUtil.sqlExecute(strSQL, objCnn)
        ElseIf manageDataType = ManageDataTypeMode.TransferSyncDataBetweenDBMode Then
            strSQL = "Select Max(SaleDate) as MaxSaleDate, Min(SaleDate) as MinSaleDate From ExportSaleTransaction" & LoginComputerID
            dtSaleTrTemp = dbUtil.List(strSQL, objCnn)
            If dtSaleTrTemp.Rows.Count <> 0 Then
                ' An empty table gives NULL aggregates. Turning them into Date.MinValue makes the
                ' check below leave exportFromDate unchanged.
                If IsDBNull(dtSaleTrTemp.Rows(0).Item("MinSaleDate")) = True Then dtSaleTrTemp.Rows(0).Item("MinSaleDate") = Date.MinValue
                myLastTransDate = CDate(dtSaleTrTemp.Rows(0).Item("MinSaleDate"))
                If myLastTransDate <> Date.MinValue Then
                    exportFromDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(myLastTransDate)
                End If

                If IsDBNull(dtSaleTrTemp.Rows(0).Item("MaxSaleDate")) = True Then dtSaleTrTemp.Rows(0).Item("MaxSaleDate") = Date.MinValue
                myLastTransDate = CDate(dtSaleTrTemp.Rows(0).Item("MaxSaleDate"))
                If myLastTransDate <> Date.MinValue Then
                    ' The upper bound is one day past the latest selected date. If dates run from
                    ' day D1 to day D5, exportFromDate becomes D1 and exportToDate becomes D5 plus
                    ' one day.
                    exportToDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(myLastTransDate.AddDays(1))
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Drops the three tables built by CreateSaleTransactionTemp. IF EXISTS lets it run even when
    ''' some or all of them were never created.
    ''' </summary>
    Public Shared Function DropSaleTransactionTemp(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim strSQL As String
        strSQL = "Drop Table If Exists ExportSaleTransaction" & LoginComputerID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists ExportCMTransaction" & LoginComputerID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists ExportSaleEndDayDetail" & LoginComputerID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
    End Function

End Class
