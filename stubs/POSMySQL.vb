' Stand-in for the outside POSMySQL DB helper library: CDBUtil runs SQL on MySQL through MySql.Data, plus the e-voucher enums.
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' Runs a query and returns its (first) result set. Errors are passed on to the caller.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, Optional ByVal objTrans As MySqlTransaction = Nothing) As DataTable
            Dim dt As New DataTable
            Using cmd As New MySqlCommand(sql, objCnn, objTrans)
                cmd.CommandTimeout = 0
                Using adapter As New MySqlDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Runs one or more statements and returns the number of rows affected. Errors are passed on
        ''' to the caller.
        ''' </summary>
        Public Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection, Optional ByVal objTrans As MySqlTransaction = Nothing) As Integer
            Using cmd As New MySqlCommand(sql, objCnn, objTrans)
                cmd.CommandTimeout = 0
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Returns an open connection to database dbName on server ipAddress. The account comes from
        ''' POS_DB_USER / POS_DB_PASSWORD (default "pos" / "pos"), the port from POS_DB_PORT (default 3306).
        ''' Tiny ints stay numbers, because the callers compare them with 0 and 1 and write them back as text.
        ''' </summary>
        Public Function EstablishConnection(ByVal ipAddress As String, ByVal dbName As String) As MySqlConnection
            Dim csb As New MySqlConnectionStringBuilder("SslMode=None;AllowUserVariables=True;Convert Zero Datetime=True;CharSet=utf8mb4;" &
                                                        "Treat Tiny As Boolean=False;Default Command Timeout=0")
            csb.Server = ipAddress
            csb.Port = CUInt(EnvironmentValue("POS_DB_PORT", "3306"))
            csb.Database = dbName
            csb.UserID = EnvironmentValue("POS_DB_USER", "pos")
            csb.Password = EnvironmentValue("POS_DB_PASSWORD", "pos")

            Dim conn As New MySqlConnection(csb.ConnectionString)
            conn.Open()
            Return conn
        End Function

        Friend Shared Function EnvironmentValue(ByVal name As String, ByVal defaultValue As String) As String
            Dim value As String = Environment.GetEnvironmentVariable(name)
            If String.IsNullOrEmpty(value) Then
                Return defaultValue
            End If
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Values of the LogType column of Voucher_SyncLog. 0 is left unused so that an unset LogType
    ''' falls to Case Else.
    ''' </summary>
    Public Enum POSEVoucherHistoryType
        ActivateVoucher = 1
        ReActivateVoucher = 2
        ReActivateVoucherFromExpired = 3
        CancelSaleEVoucher = 4
        ReserveVoucher = 5
        ReReserveVoucher = 6
        ChangeRecipientNameForEVoucher = 7
        ChangeVATForEVoucher = 8
        CancelSaleAndConfirmEVoucher = 9
    End Enum

    ''' <summary>
    ''' Voucher_VoucherNo.VoucherStatus. The sync code itself writes 0, 1, 2, 3, 4 and 99, so the
    ''' expired status must be none of them (and above all not 1, which it turns into).
    ''' </summary>
    Public Enum POSEVoucherStatus
        ExpiredDate = 5
    End Enum

    ''' <summary>
    ''' Voucher_Header.IsVAT / Voucher_VoucherNo.IsVAT. The sync code writes 0 for "no VAT", so the
    ''' 10% VAT default is 1.
    ''' </summary>
    Public Enum POSEVoucherVATType
        VAT10 = 1
    End Enum

End Namespace
