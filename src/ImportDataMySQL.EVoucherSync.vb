Imports System.Text
Imports POSMySQL
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports pRoMiSeUtil.pRoMiSeUtil
Imports AMS.Profile
Imports System.Math
Imports pRoMiSe.AMS
Imports pRoMiSe.AMS.ManageDataAddition
Imports pRoMiSe.AMS.POSMySQLDBFrontProperty
Imports pRoMiSe.AMS.POSMySQLDBFrontProperty.POSControl

Partial Public Class ImportDataMySQL

#Region "Sync Evoucher"
    ''' <summary>
    ''' Applies each pending e-voucher sync log row to its Voucher_VoucherNo record, then rewrites
    ''' the sync log with the outcome of every row. For each row the method shifts shop, transaction
    ''' and computer IDs by a brand-based offset and builds one UPDATE chosen by LogType. It runs
    ''' that statement on the caller's connection and transaction, so committing or rolling back is
    ''' left to the caller. A failure on one row is written to the import error log and recorded on
    ''' that row, and the loop carries on with the next row. After the loop, every log row is
    ''' deleted by LogUDID in batches and a copy of the updated table is inserted back, and the
    ''' method always returns 0; per-row results travel in SyncStatus, SyncNote and NoSync.
    ''' </summary>
    Public Shared Function EVoucher_SyncAndSetStatusForEVoucher(ByVal dbUtil As CDBUtil, _
                                                ByVal objCnn As MySqlConnection, _
                                                ByVal objTrans As MySqlTransaction, _
                                                ByVal syncDateTime As Date, _
                                                ByRef dtVoucherSyncLog As DataTable) As Integer

        ' An empty log table returns at once, without any database work and without the delete and
        ' reinsert steps below.
        If dtVoucherSyncLog.Rows.Count = 0 Then
            Return 0
        End If
        Dim dtUpdateEVoucherSyncLog As DataTable
        Dim dtVoucher As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim brandIDOffset As Integer
        Dim sql As String
        Dim sbDeleteLogUDIDs As StringBuilder
        Dim tmp As String
        Dim logstr As String
        Dim saleDate As String
        Dim insertDate As String
        Dim staffName As String
        Dim voucherStatus As Integer
        Dim isVAT As Integer
        For i = 0 To dtVoucherSyncLog.Rows.Count - 1
            ' Every row counts as one more attempt and starts out as synced (SyncStatus 1). The
            ' status drops back to 0 only for an unknown LogType or when an exception is caught.
            dtVoucherSyncLog.Rows(i)("NoSync") += 1
            dtVoucherSyncLog.Rows(i)("SyncDateTime") = syncDateTime
            dtVoucherSyncLog.Rows(i)("SyncStatus") = 1
            ' Adding BrandID times 10,000,000 puts the IDs of different brands in separate ranges,
            ' provided each raw ID stays below 10,000,000. For example, BrandID 3 with ShopID 12
            ' gives 30000012. IDs equal to 0 are left at 0, so a missing value stays 0 and is not
            ' turned into the bare offset.
            brandIDOffset = 10000000 * dtVoucherSyncLog.Rows(i)("BrandID")
            If dtVoucherSyncLog.Rows(i)("ShopID") <> 0 Then
                ' These shifted values are written back into the row itself, so both the UPDATE
                ' statements and the log rows reinserted at the end carry the offset IDs.
                dtVoucherSyncLog.Rows(i)("ShopID") += brandIDOffset
            End If
            If dtVoucherSyncLog.Rows(i)("TransactionID") <> 0 Then
                dtVoucherSyncLog.Rows(i)("TransactionID") += brandIDOffset
            End If
            If dtVoucherSyncLog.Rows(i)("ComputerID") <> 0 Then
                dtVoucherSyncLog.Rows(i)("ComputerID") += brandIDOffset
            End If
            ' tmp holds extra WHERE conditions that are appended to every UPDATE. A VoucherID of 5
            ' and a VShopID of 2 give " AND VoucherID = 5 AND VShopID = 2". With both at 0 it
            ' stays a single space and adds no filter. It is also quoted in the error log text.
            tmp = " "
            If dtVoucherSyncLog.Rows(i)("VoucherID") <> 0 Then
                tmp &= " AND VoucherID = " & dtVoucherSyncLog.Rows(i)("VoucherID") & " "
            End If
            If dtVoucherSyncLog.Rows(i)("VShopID") <> 0 Then
                tmp &= " AND VShopID = " & dtVoucherSyncLog.Rows(i)("VShopID") & " "
            End If
            ' InsertDateTime is the event time used for UseDate, UpdateDate and the other dates,
            ' and for the ordering guard in the UPDATEs. When it is null, the time of this sync
            ' run is used instead.
            If IsDBNull(dtVoucherSyncLog.Rows(i)("InsertDateTime")) Then
                insertDate = FormatDateTimeForMySQL(syncDateTime)
            Else
                insertDate = FormatDateTimeForMySQL(dtVoucherSyncLog.Rows(i)("InsertDateTime"))
            End If

            Try
                ' Only rows with ProcessStatus 0 are applied to vouchers. Other rows are still
                ' counted, stamped, deleted and reinserted, but no voucher UPDATE runs for them.
                If dtVoucherSyncLog.Rows(i)("ProcessStatus") = 0 Then
                    ' Null text columns are replaced with empty strings so they can be
                    ' concatenated into SQL and passed to ReplaceSuitableStringForSQL. The
                    ' replacements stay in the row and are saved when the log is rewritten.
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("CustomerCode")) Then
                        dtVoucherSyncLog.Rows(i)("CustomerCode") = ""
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("CustomerName")) Then
                        dtVoucherSyncLog.Rows(i)("CustomerName") = ""
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("TranKey")) Then
                        dtVoucherSyncLog.Rows(i)("TranKey") = ""
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("ShopCode")) Then
                        dtVoucherSyncLog.Rows(i)("ShopCode") = ""
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("ShopName")) Then
                        dtVoucherSyncLog.Rows(i)("ShopName") = ""
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("ReceiptNo")) Then
                        dtVoucherSyncLog.Rows(i)("ReceiptNo") = ""
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("StaffCode")) Then
                        dtVoucherSyncLog.Rows(i)("StaffCode") = ""
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("StaffName")) Then
                        dtVoucherSyncLog.Rows(i)("StaffName") = ""
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("POSNote")) Then
                        dtVoucherSyncLog.Rows(i)("POSNote") = ""
                    End If

                    ' An unquoted NULL literal is placed straight into the SQL when there is no
                    ' sale date. Otherwise the formatted date from FormatDateForMySQL is used.
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("SaleDate")) Then
                        saleDate = "NULL"
                    Else
                        saleDate = FormatDateForMySQL(dtVoucherSyncLog.Rows(i)("SaleDate"))
                    End If
                    If IsDBNull(dtVoucherSyncLog.Rows(i)("InsertDateTime")) Then
                        insertDate = FormatDateTimeForMySQL(syncDateTime)
                    Else
                        insertDate = FormatDateTimeForMySQL(dtVoucherSyncLog.Rows(i)("InsertDateTime"))
                    End If
                    ' staffName is taken after the null check above, so it is never DBNull. It is
                    ' written to whichever use, update, cancel, reserve or activate staff name
                    ' columns the chosen statement sets.
                    staffName = dtVoucherSyncLog.Rows(i)("StaffName")
                    ' Every branch targets Voucher_VoucherNo by VoucherSN and adds "UpdateDate <
                    ' insertDate". A voucher already updated at or after this log entry's time is
                    ' therefore left untouched, so older events cannot overwrite newer state.
                    Select Case dtVoucherSyncLog.Rows(i)("LogType")
                        Case POSEVoucherHistoryType.ActivateVoucher 'Kích hoạt EVoucher
                            voucherStatus = 2
                            ' Activation writes the customer, member, card and sale details, plus
                            ' use amounts, from the log row. VoucherNote is cleared and UseBy and
                            ' UpdateBy are set to 0.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "CustomerCode = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("CustomerCode")) & "', " & _
                                    "CustomerName = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("CustomerName")) & "', " & _
                                    "MemberID = " & dtVoucherSyncLog.Rows(i)("MemberID") & ", " & _
                                    "CardID = " & dtVoucherSyncLog.Rows(i)("CardID") & ", " & _
                                    "TransactionID = " & dtVoucherSyncLog.Rows(i)("TransactionID") & ", " & _
                                    "ComputerID = " & dtVoucherSyncLog.Rows(i)("ComputerID") & ", " & _
                                    "TranKey = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("TranKey")) & "', " & _
                                    "SaleDate = " & saleDate & ", " & _
                                    "UseBrandID = " & dtVoucherSyncLog.Rows(i)("BrandID") & ", " & _
                                    "ShopID = " & dtVoucherSyncLog.Rows(i)("ShopID") & ", " & _
                                    "ShopCode = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ShopCode")) & "', " & _
                                    "ShopName = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ShopName")) & "', " & _
                                    "ReceiptNo = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ReceiptNo")) & "', " & _
                                    "ReceiptAmount = " & Convert.ToString(dtVoucherSyncLog.Rows(i)("ReceiptAmount"), Globalization.CultureInfo.InvariantCulture) & ", " & _
                                    "VoucherNote = '', " & _
                                    "UseAmount = " & Convert.ToString(dtVoucherSyncLog.Rows(i)("UseAmount"), Globalization.CultureInfo.InvariantCulture) & ", " & _
                                    "UseBy = 0, " & _
                                    "UseStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UseDate = " & insertDate & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & _
                                    " Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                        Case POSEVoucherHistoryType.ReActivateVoucher 'Kim hoat lai EVoucher - Active -> Active
                            voucherStatus = 1
                            ' Sets status 1 and clears all reservation columns, with
                            ' ReserveDateTime set to NULL and the shop and staff names set to
                            ' empty.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                    "ReserveDateTime = NULL, " & _
                                    "ReserveShopCode = '', " & _
                                    "ReserveShopName = '' , ReserveStaffName = '' " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                        Case POSEVoucherHistoryType.ReActivateVoucherFromExpired 'Kim hoat lai EVoucher - Expire Date -> Active
                            voucherStatus = 1
                            ' Same reset as the plain reactivation, but the extra VoucherStatus
                            ' condition means it only matches vouchers currently in the
                            ' ExpiredDate status.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                    "ReserveDateTime = NULL, " & _
                                    "ReserveShopCode = '', " & _
                                    "ReserveShopName = '' , ReserveStaffName = '' " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & " AND VoucherStatus = " & POSEVoucherStatus.ExpiredDate & tmp
                        Case POSEVoucherHistoryType.CancelSaleEVoucher 'Huy hon don - Sold -> Active
                            voucherStatus = 99
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "CancelBy = 0, " & _
                                    "CancelStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    " CancelDate = " & insertDate & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                    "ReserveDateTime = " & insertDate & " " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                            voucherStatus = 1
                            ' The statement executed for this case returns the voucher to status
                            ' 1. It zeroes or empties every transaction, shop, receipt and use
                            ' column, and sets SaleDate and UseDate to NULL.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "TransactionID = 0, " & _
                                    "ComputerID = 0, " & _
                                    "TranKey = '', " & _
                                    "SaleDate = NULL, " & _
                                    "UseBrandID = 0, " & _
                                    "ShopID = 0, " & _
                                    "ShopCode = '', " & _
                                    "ShopName = '', " & _
                                    "ReceiptNo = '', " & _
                                    "ReceiptAmount = 0, " & _
                                    "UseAmount = 0 , " & _
                                    "UseBy = 0, " & _
                                    "UseStaffName = '', " & _
                                    "UseDate = NULL, " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & " " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                        Case POSEVoucherHistoryType.ReserveVoucher 'Reserve EVoucher - Active -> Reserve
                            voucherStatus = 3
                            ' Reserving writes the shop code, shop name and staff name from the
                            ' log row into the Reserve columns, and uses the event time as
                            ' ReserveDateTime.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                    "ReserveDateTime = " & insertDate & ", " & _
                                    "ReserveShopCode = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ShopCode")) & "', " & _
                                    "ReserveShopName = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ShopName")) & "', " & _
                                    "ReserveStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "' " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                        Case POSEVoucherHistoryType.ReReserveVoucher 'Reserve lai EVoucher - Reserve -> Reserve
                            voucherStatus = 4
                            ' Same column changes as a first reservation, but the status written
                            ' is 4 and the reservation details are refreshed.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                    "ReserveDateTime = " & insertDate & ", " & _
                                    "ReserveShopCode = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ShopCode")) & "', " & _
                                    "ReserveShopName = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ShopName")) & "', " & _
                                    "ReserveStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "' " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                        Case POSEVoucherHistoryType.ChangeRecipientNameForEVoucher 'Thay doi ten nguoi mua EVoucher 
                            voucherStatus = 1
                            ' Writes the log row's transaction, shop and receipt details into the
                            ' Sale* columns rather than the use columns. It also writes the sale
                            ' VAT type, discount and price, and the activation stamps, and sets
                            ' IsVAT to 0.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "CustomerCode = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("CustomerCode")) & "', " & _
                                    "CustomerName = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("CustomerName")) & "', " & _
                                    "MemberID = " & dtVoucherSyncLog.Rows(i)("MemberID") & ", " & _
                                    "CardID = " & dtVoucherSyncLog.Rows(i)("CardID") & ", " & _
                                    "SaleTransactionID = " & dtVoucherSyncLog.Rows(i)("TransactionID") & ", " & _
                                    "SaleComputerID = " & dtVoucherSyncLog.Rows(i)("ComputerID") & ", " & _
                                    "SaleTranKey = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("TranKey")) & "', " & _
                                    "SaleDate = " & saleDate & ", " & _
                                    "SaleBrandID = " & dtVoucherSyncLog.Rows(i)("BrandID") & ", " & _
                                    "SaleShopID = " & dtVoucherSyncLog.Rows(i)("ShopID") & ", " & _
                                    "SaleShopCode = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ShopCode")) & "', " & _
                                    "SaleShopName = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ShopName")) & "', " & _
                                    "SaleReceiptNo = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("ReceiptNo")) & "', " & _
                                    "SaleReceiptAmount = " & Convert.ToString(dtVoucherSyncLog.Rows(i)("ReceiptAmount"), Globalization.CultureInfo.InvariantCulture) & ", " & _
                                    "SaleVATType = " & dtVoucherSyncLog.Rows(i)("SaleVoucherVATType") & ", " & _
                                    "SaleDiscount = " & Convert.ToString(dtVoucherSyncLog.Rows(i)("SaleVoucherDiscount"), Globalization.CultureInfo.InvariantCulture) & ", " & _
                                    "SalePrice = " & Convert.ToString(dtVoucherSyncLog.Rows(i)("SaleVoucherPrice"), Globalization.CultureInfo.InvariantCulture) & ", " & _
                                    "ActivateBy = 0, " & _
                                    "ActivateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "ActivateDate = " & insertDate & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                    "IsVAT = 0 " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                        Case POSEVoucherHistoryType.ChangeVATForEVoucher 'Thay doi Vat for EVoucher 
                            voucherStatus = 0
                            ' IsVAT comes from the voucher's header, joined on VoucherHeaderID and
                            ' VHShopID, and is read inside the same transaction. If no header row
                            ' matches, VAT10 is used as the value.
                            sql = "Select vh.IsVAT From Voucher_Header vh, Voucher_VoucherNo vn Where vh.VoucherHeaderID = vn.VoucherHeaderID AND vh.VHShopID = vn.VHShopID AND  vn.VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' "
                            dtVoucher = dbUtil.List(sql, objCnn, objTrans)
                            If dtVoucher.Rows.Count = 0 Then
                                isVAT = POSEVoucherVATType.VAT10
                            Else
                                isVAT = dtVoucher.Rows(0)("IsVAT")
                            End If
                            ' Sets status 0, clears the reservation columns and copies the
                            ' header's IsVAT onto the voucher row.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                    "ReserveDateTime = NULL, " & _
                                    "ReserveShopCode = '', " & _
                                    "ReserveShopName = '' , ReserveStaffName = '', " & _
                                    "IsVAT = " & isVAT & " " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                        Case POSEVoucherHistoryType.CancelSaleAndConfirmEVoucher 'Cancel Sold EVoucher , Confirm Active EVoucher
                            voucherStatus = 99
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "CancelBy = 0, " & _
                                    "CancelStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    " CancelDate = " & insertDate & ", " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                    "ReserveDateTime = " & insertDate & " " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                            voucherStatus = 0
                            ' This branch then reuses sql for the header IsVAT lookup, in the same
                            ' way as the ChangeVATForEVoucher case, before building its final
                            ' UPDATE.
                            sql = "Select vh.IsVAT From Voucher_Header vh, Voucher_VoucherNo vn Where vh.VoucherHeaderID = vn.VoucherHeaderID AND vh.VHShopID = vn.VHShopID AND  vn.VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' "
                            dtVoucher = dbUtil.List(sql, objCnn, objTrans)
                            If dtVoucher.Rows.Count = 0 Then
                                isVAT = POSEVoucherVATType.VAT10
                            Else
                                isVAT = dtVoucher.Rows(0)("IsVAT")
                            End If
                            ' The executed statement sets status 0, clears the Sale* and use
                            ' columns, and applies the header's IsVAT.
                            sql = "Update Voucher_VoucherNo Set " & _
                                    "VoucherStatus = " & voucherStatus & ", " & _
                                    "SaleTransactionID = 0, " & _
                                    "SaleComputerID = 0, " & _
                                    "SaleTranKey = '', " & _
                                    "SaleBrandID = 0, " & _
                                    "SaleShopID = 0, " & _
                                    "SaleShopCode = '', " & _
                                    "SaleShopName = '', " & _
                                    "SaleReceiptNo = '', " & _
                                    "SaleReceiptAmount = 0 , " & _
                                    "UseBy = 0, " & _
                                    "UseStaffName = '', " & _
                                    "UseDate = NULL, " & _
                                    "UpdateBy = 0, " & _
                                    "UpdateStaffName = '" & ReplaceSuitableStringForSQL(staffName) & "', " & _
                                    "UpdateDate = " & insertDate & ", " & _
                                     "IsVAT = " & isVAT & " " & _
                                    "Where VoucherSN = '" & ReplaceSuitableStringForSQL(dtVoucherSyncLog.Rows(i)("VoucherSN")) & "' " & _
                                    "AND UpdateDate < " & insertDate & tmp
                        ' An unrecognised LogType produces no statement and marks the row as not
                        ' synced. The row is still rewritten into the log below, with its attempt
                        ' count increased.
                        Case Else
                            sql = ""
                            dtVoucherSyncLog.Rows(i)("SyncStatus") = 0
                    End Select
                    ' Only one statement runs per row: the last value assigned to sql in the
                    ' chosen branch.
                    If sql <> "" Then
                        dbUtil.sqlExecute(sql, objCnn, objTrans)
                    End If
                End If
            Catch ex As Exception
                ' A null VoucherSN is set to an empty string first, so that building the log
                ' message cannot fail inside the handler.
                If IsDBNull(dtVoucherSyncLog.Rows(i)("VoucherSN")) Then
                    dtVoucherSyncLog.Rows(i)("VoucherSN") = ""
                End If
                logstr = "EVoucher Serial Number = '" & dtVoucherSyncLog.Rows(i)("VoucherSN") & tmp & "' : " & ex.ToString
                ' The exception is logged and swallowed, so one bad row does not stop the loop or
                ' abort the caller's transaction from here.
                ManageDataFileAndFolderModule.WriteImportErrorToLogFile("EVoucher_SyncAndSetStatusForEVoucher Error : ", logstr, 0)
                dtVoucherSyncLog.Rows(i)("SyncStatus") = 0
                ' Mid is 1-based, so this keeps at most the first 255 characters of the exception
                ' text for the SyncNote column.
                dtVoucherSyncLog.Rows(i)("SyncNote") = Mid(ex.ToString, 1, 255)
            End Try
        Next
        ' The copy carries every change made above, including counters, timestamps, offset IDs,
        ' emptied nulls and sync status. These are the values reinserted after the originals are
        ' deleted.
        dtUpdateEVoucherSyncLog = dtVoucherSyncLog.Copy()
        sbDeleteLogUDIDs = New StringBuilder
        j = 0
        For i = 0 To dtUpdateEVoucherSyncLog.Rows.Count - 1
            ' The check runs before appending, so a batch is flushed once it holds 201 IDs. For
            ' example, 450 rows are deleted in batches of 201, 201 and 48.
            If j > 200 Then
                tmp = sbDeleteLogUDIDs.ToString
                If tmp <> "" Then
                    sql = "Delete From Voucher_SyncLog " & _
                          "Where LogUDID IN (" & Mid(tmp, 1, Len(tmp) - 2) & ")"
                    dbUtil.sqlExecute(sql, objCnn, objTrans)
                End If
                sbDeleteLogUDIDs = New StringBuilder
                j = 0
            End If
            ' LogUDID values are quoted as strings in the IN list, whatever their column type.
            sbDeleteLogUDIDs.Append("'" & ReplaceSuitableStringForSQL(dtUpdateEVoucherSyncLog.Rows(i)("LogUDID").ToString()) & "', ")
            j += 1
        Next
        ' Flushes the final partial batch. It holds between 1 and 201 IDs, depending on how many
        ' rows were left after the last full batch.
        If j <> 0 Then
            tmp = sbDeleteLogUDIDs.ToString
            If tmp <> "" Then
                sql = "Delete From Voucher_SyncLog " & _
                      "Where LogUDID IN (" & Mid(tmp, 1, Len(tmp) - 2) & ")"
                dbUtil.sqlExecute(sql, objCnn, objTrans)
            End If
            sbDeleteLogUDIDs = New StringBuilder
            j = 0
        End If

        If dtUpdateEVoucherSyncLog.Rows.Count > 0 Then
            ' Reinserting the updated copy after the deletes makes this delete-and-insert pair act
            ' as an update of the sync log rows, inside the caller's transaction.
            AddBlockOfDataInToDatabase(dbUtil, objCnn, objTrans, dtUpdateEVoucherSyncLog, "Voucher_SyncLog", False, "")
        End If
        ' The return value is always 0; callers read the per-row outcome from the rows of
        ' dtVoucherSyncLog, which were changed in place.
        Return 0
    End Function
#End Region

End Class
