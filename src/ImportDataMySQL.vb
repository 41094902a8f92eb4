Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Partial Public Class ImportDataMySQL


#Region "Generate Command"

    ''' <summary>
    ''' Reads the column layout of TableName with MySQL's SHOW FIELDS, which returns one row per
    ''' column. Later methods use only its Field and Type values. When checkExistColumn is set, the
    ''' layout is trimmed to the columns that dtAddUpdateData also has, so the column list and value
    ''' list built from it match the data. Example: the table has ID, Name and Price, and the data
    ''' has ID and Name; the Price row is removed.
    ''' </summary>
    Public Shared Function GetTableInfo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal TableName As String, ByVal dtAddUpdateData As DataTable, ByVal checkExistColumn As Boolean) As DataTable
        Dim tmpTableStructure As DataTable
        tmpTableStructure = dbUtil.List("Show FIELDS From " & TableName, objCnn, objTrans)
        ' With no data rows, the full layout is returned untrimmed, even when checkExistColumn is
        ' True.
        If dtAddUpdateData.Rows.Count = 0 Then
            Return tmpTableStructure
        End If

        If checkExistColumn Then
            Dim i As Integer
            For i = 0 To tmpTableStructure.Rows.Count - 1
                ' The For bound is read once, before the loop starts. After removals the index can
                ' reach the shrunken row count, and this exit stops it from reading past the end.
                ' Example: with 3 rows, row 0 is removed, so i goes back to 0 and 2 rows remain;
                ' when i later reaches 2, the loop ends here.
                If i = tmpTableStructure.Rows.Count Then Exit For
                If Not dtAddUpdateData.Columns.Contains(tmpTableStructure.Rows(i).Item("Field")) Then
                    tmpTableStructure.Rows.RemoveAt(i)
                    ' Stepping back one keeps the row that slid into position i from being skipped
                    ' when the loop moves on.
                    i -= 1
                End If
            Next

        End If
        Return tmpTableStructure
    End Function
    ''' <summary>
    ''' Shorter overloads pass empty strings for the excluded column and the prefix, and the
    ''' three-argument version does the work.
    ''' </summary>
    Public Shared Function GenerateAddColumnSQL(ByVal TableStructure As DataTable) As String
        Return GenerateAddColumnSQL(TableStructure, "")
    End Function
    Public Shared Function GenerateAddColumnSQL(ByVal TableStructure As DataTable, ByVal notIncludeColumn As String) As String
        Return GenerateAddColumnSQL(TableStructure, notIncludeColumn, "")
    End Function
    ''' <summary>
    ''' Builds a comma-separated column list in layout order, leaving out the one column named
    ''' notIncludeColumn. Each kept name gets the optional prefix. Example: fields ID, Name and
    ''' Price with "Price" excluded and prefix "a." give "a.ID,a.Name". An empty layout gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function GenerateAddColumnSQL(ByVal TableStructure As DataTable, ByVal notIncludeColumn As String, ByVal textInfrontColumnName As String) As String
        Dim iIndex As Integer
        Dim iAddIndex As Integer = 0
        Dim sColumnList() As String = {}
        For iIndex = 0 To TableStructure.Rows.Count - 1
            If TableStructure.Rows(iIndex).Item("Field") <> notIncludeColumn Then
                ' The array grows by one slot for each kept column, so String.Join places no blank
                ' entries between names.
                ReDim Preserve sColumnList(iAddIndex)
                If textInfrontColumnName <> "" Then
                    sColumnList(iAddIndex) = textInfrontColumnName & TableStructure.Rows(iIndex).Item("Field")
                Else
                    sColumnList(iAddIndex) = TableStructure.Rows(iIndex).Item("Field")
                End If
                iAddIndex += 1
            End If
        Next
        Return String.Join(",", sColumnList)
    End Function
    ''' <summary>
    ''' Returns the SQL literal for one cell. columnIndex picks a row of the layout, and the value
    ''' is then looked up by that field's name in row RowIndex of UpdateData, so the two tables only
    ''' need to share column names, not column positions. DBNull becomes NULL, and dates are written
    ''' as ODBC-style escapes.
    ''' </summary>
    Public Shared Function GetStringDataFieldForAddSQL(ByVal TableStructure As DataTable, ByVal UpdateData As DataTable, ByVal RowIndex As Integer, ByVal columnIndex As Integer) As String
        Dim DateTmp As Date
        Dim strTmp As String
        Dim ciField As System.Globalization.CultureInfo = _
         System.Globalization.CultureInfo.InvariantCulture


        Dim sColumnName As String
        sColumnName = TableStructure.Rows(columnIndex).Item("Field")
        Dim sValueString As String
        If IsDBNull(UpdateData.Rows(RowIndex).Item(sColumnName)) Then
            sValueString = "NULL"
        Else
            Select Case UCase(sColumnName)
                ' For this column the stored value is ignored. The text is read from the row's
                ' DecodePasswordPocket column instead, which must therefore exist, and is wrapped
                ' in an EnCode call keyed by GlobalVariable.strMySQLEncodePassword.
                Case "STAFFPASSWORDPOCKET"
                    If IsDBNull(UpdateData.Rows(RowIndex).Item("DecodePasswordPocket")) Then
                        ' A null source value is replaced with "" inside the caller's DataTable
                        ' itself, so the row is changed by this call.
                        UpdateData.Rows(RowIndex).Item("DecodePasswordPocket") = ""
                    End If
                    strTmp = CStr(UpdateData.Rows(RowIndex).Item("DecodePasswordPocket"))
                    sValueString = "EnCode('" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(strTmp) & "','" & GlobalVariable.strMySQLEncodePassword & "')"
                Case Else
                    ' Only the exact type text "datetime" or "date" gets date handling. Every
                    ' other reported type, including numbers, goes through the quoted-string
                    ' branch.
                    If TableStructure.Rows(columnIndex).Item("Type") = "datetime" Then
                        DateTmp = UpdateData.Rows(RowIndex).Item(TableStructure.Rows(columnIndex).Item("Field"))
                        ' Date.MinValue is treated as "no date" and written as NULL rather than as
                        ' a timestamp.
                        If DateTmp = Date.MinValue Then
                            sValueString = "NULL"
                        Else
                            sValueString = "{ ts '" & DateTmp.ToString("yyyy-MM-dd HH:mm:ss", ciField) & "' }"
                        End If

                    ElseIf TableStructure.Rows(columnIndex).Item("Type") = "date" Then
                        DateTmp = UpdateData.Rows(RowIndex).Item(TableStructure.Rows(columnIndex).Item("Field"))
                        If DateTmp = Date.MinValue Then
                            sValueString = "NULL"
                        Else
                            sValueString = "{ d '" & DateTmp.ToString("yyyy-MM-dd ", ciField) & "' }"
                        End If
                    Else
                        ' The invariant culture fixes the number format, so 12.5 is written as
                        ' "12.5" whatever the machine's regional settings. Numbers are still sent
                        ' quoted, like text.
                        strTmp = Convert.ToString(UpdateData.Rows(RowIndex).Item(TableStructure.Rows(columnIndex).Item("Field")), ciField)
                        strTmp = strTmp.Replace(Chr(160), "") ' Remove character that cannot be added to database
                        strTmp = strTmp.Replace(vbTab, "") ' Remove tab that cannot be added to database
                        ' After the stray characters are stripped, the text is passed through
                        ' pRoMiSeUtil's ReplaceSuitableStringForSQL and wrapped in single quotes.
                        sValueString = "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(strTmp) & "'"
                    End If
            End Select
        End If

        Return sValueString
    End Function
    ''' <summary>
    ''' Produces the value list for one row, with one entry per layout row and in the same order as
    ''' GenerateAddColumnSQL with nothing excluded, so the two lists pair up in an INSERT. Example:
    ''' fields ID and Name with the row (5, DBNull) give "'5',NULL".
    ''' </summary>
    Public Shared Function GenerateAddSQL(ByVal TableStructure As DataTable, ByVal UpdateData As DataTable, ByVal RowIndex As Integer) As String
        Dim iIndex As Integer
        ' The array is sized from the layout up front. An empty layout gives an empty array, and
        ' the join then returns "".
        Dim sValue(TableStructure.Rows.Count - 1) As String
        Dim ciField As System.Globalization.CultureInfo = _
           System.Globalization.CultureInfo.InvariantCulture
        Dim iAddIndex As Integer
        iAddIndex = 0
        For iIndex = 0 To TableStructure.Rows.Count - 1
            sValue(iAddIndex) = GetStringDataFieldForAddSQL(TableStructure, UpdateData, RowIndex, iIndex)
            iAddIndex += 1
        Next
        Return String.Join(",", sValue)
    End Function
    ''' <summary>
    ''' A variant that skips one column, meant to be paired with
    ''' GenerateAddColumnSQL(TableStructure, notIncludeColumnName). It formats values inline instead
    ''' of calling GetStringDataFieldForAddSQL. So it has no password-column case and no stripping
    ''' of Chr(160) or tabs, and its string branch relies on VB's implicit conversion to String
    ''' rather than the invariant-culture Convert.ToString used above.
    ''' </summary>
    Public Shared Function GenerateAddSQL(ByVal TableStructure As DataTable, ByVal UpdateData As DataTable, ByVal RowIndex As Integer, ByVal notIncludeColumnName As String) As String
        Dim iIndex As Integer
        Dim iAddIndex As Integer
        Dim DateTmp As Date
        Dim sValue() As String = {}
        Dim strTmp As String
        Dim ciField As System.Globalization.CultureInfo = _
           System.Globalization.CultureInfo.InvariantCulture
        iAddIndex = 0
        For iIndex = 0 To TableStructure.Rows.Count - 1
            If TableStructure.Rows(iIndex).Item("Field") <> notIncludeColumnName Then
                Dim sValueString As String
                If IsDBNull(UpdateData.Rows(RowIndex).Item(TableStructure.Rows(iIndex).Item("Field"))) Then
                    sValueString = "NULL"
                ElseIf TableStructure.Rows(iIndex).Item("Type") = "datetime" Then
                    DateTmp = UpdateData.Rows(RowIndex).Item(TableStructure.Rows(iIndex).Item("Field"))
                    If DateTmp = Date.MinValue Then
                        sValueString = "NULL"
                    Else
                        sValueString = "{ ts '" & DateTmp.ToString("yyyy-MM-dd HH:mm:ss", ciField) & "' }"
                    End If
                ElseIf TableStructure.Rows(iIndex).Item("Type") = "date" Then
                    DateTmp = UpdateData.Rows(RowIndex).Item(TableStructure.Rows(iIndex).Item("Field"))
                    If DateTmp = Date.MinValue Then
                        sValueString = "NULL"
                    Else
                        sValueString = "{ d '" & DateTmp.ToString("yyyy-MM-dd", ciField) & "' }"

                    End If
                Else
                    strTmp = UpdateData.Rows(RowIndex).Item(TableStructure.Rows(iIndex).Item("Field"))
                    sValueString = "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(strTmp) & "'"

                End If
                ' The array grows only for columns that are kept, so skipping a column leaves no
                ' gap in the joined list.
                ReDim Preserve sValue(iAddIndex)
                sValue(iAddIndex) = sValueString
                iAddIndex += 1
            End If
        Next
        Return String.Join(",", sValue)
    End Function
#End Region

    ''' <summary>
    ''' Sums every PrepaidCardHistory amount per CardID, PayTypeID and ProductLevelID, and writes
    ''' each sum into the matching PrepaidCardInfo row as CurrentAmountMoney. Example: history
    ''' amounts 100 and -30 for one card, pay type and level set its current amount to 70. Cards
    ''' with no history rows are not touched. The method returns 1 when it finishes, and errors
    ''' propagate to the caller.
    ''' </summary>
    Public Shared Function ReCalculatePrepaidCurrentAmount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Integer
        Try
            Dim sSQL As String
            sSQL = "Select CardID, PayTypeID, ProductLevelID, Sum(Amount) as CurrentAmount " & _
            "From PrepaidCardHistory Group by CardID, PayTypeID, ProductLevelID "
            Dim dt As DataTable
            dt = dbUtil.List(sSQL, objCnn, objTrans)
            Dim iIndex As Integer
            For iIndex = 0 To dt.Rows.Count - 1
                ' The sum is formatted with the invariant culture so the decimal point stays "."
                ' in the SQL. The three IDs are concatenated without quotes, so they are compared
                ' as numbers.
                sSQL = " Update PrepaidCardInfo " & _
                " Set CurrentAmountMoney = " & Convert.ToString(dt.Rows(iIndex).Item("CurrentAmount"), System.Globalization.CultureInfo.InvariantCulture) & _
                " Where CardID = " & dt.Rows(iIndex).Item("CardID") & _
                " AND PayTypeID = " & dt.Rows(iIndex).Item("PayTypeID") & " AND " & _
                "  ProductLevelID = " & dt.Rows(iIndex).Item("ProductLevelID")
                dbUtil.sqlExecute(sSQL, objCnn, objTrans)

            Next
        Catch ex As System.Exception
            Throw ex
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Collects every product whose department belongs to a group with ProductLevelID equal to
    ''' shopID, then deletes those products' rows from SpaProductStaff, SpaProductStaffNumber and
    ''' SpaProductRoom, all on the caller's connection and transaction.
    ''' </summary>
    Public Shared Function DeleteSpaProductStaffRoomfFromDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer) As Integer
        Dim sSQL As String
        sSQL = "Select ProductID From Products p, ProductDept pd, ProductGroup pg " & _
        "Where p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " & _
        " pg.ProductLevelID = " & shopID

        Dim dt As DataTable
        dt = dbUtil.List(sSQL, objCnn, objTrans)
        Dim iIndex As Integer
        Dim sProductList As String
        sProductList = ""
        For iIndex = 0 To dt.Rows.Count - 1
            sProductList = sProductList & dt.Rows(iIndex).Item("ProductID") & ", "
        Next
        If sProductList <> "" Then
            ' Drops the trailing ", " and wraps the result in parentheses. Example: "3, 8, "
            ' becomes "(3, 8)".
            sProductList = "(" & Mid(sProductList, 1, Len(sProductList) - 2) & ")"
        Else
            ' With no products found, "(-1)" keeps each IN clause syntactically valid, so the
            ' three deletes still run.
            sProductList = "(-1)"
        End If

        sSQL = "Delete From SpaProductStaff Where ProductID IN " & sProductList

        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        sSQL = "Delete From SpaProductStaffNumber Where ProductID IN " & sProductList

        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        sSQL = "Delete From SpaProductRoom Where ProductID IN " & sProductList

        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' For the four product overwrite tables only, removes in place every row whose ProductID has
    ''' no match in dtUpdateProduct. The match is found with DataTable.Select and a "ProductID = n"
    ''' filter, so ProductID is treated as numeric. Other tables in the DataSet are left as they
    ''' are.
    ''' </summary>
    Public Shared Function RemoveNotUpdateProductInOverWriteDataTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtUpdateProduct As DataTable, ByRef dsUpdateData As DataSet) As Integer
        Dim iIndex As Integer
        For iIndex = 0 To dsUpdateData.Tables.Count - 1
            Select Case UCase(dsUpdateData.Tables(iIndex).TableName)
                Case "PRODUCTSHOPOVERWRITE", "PRODUCTPRICEOVERWRITE", "PCOMPONENTGROUPOVERWRITE", "PRODUCTCOMPONENTOVERWRITE"
                    Dim iRowIndex As Integer
                    For iRowIndex = 0 To dsUpdateData.Tables(iIndex).Rows.Count - 1
                        ' The loop bound was fixed before any removal, so this exit stops the
                        ' index once it passes the shrinking row count. Stepping back after a
                        ' removal re-checks the row that moved into the freed slot.
                        If iRowIndex >= dsUpdateData.Tables(iIndex).Rows.Count Then Exit For
                        Dim drs As DataRow()
                        drs = dtUpdateProduct.Select("ProductID = " & dsUpdateData.Tables(iIndex).Rows(iRowIndex).Item("ProductID"))
                        If drs.Length = 0 Then
                            dsUpdateData.Tables(iIndex).Rows.RemoveAt(iRowIndex)
                            iRowIndex -= 1
                        End If
                    Next
            End Select
        Next
    End Function
    ''' <summary>
    ''' Works in reward mode or redeem mode according to isUpdateReward, which picks the key column.
    ''' It first trims the mode's own tables in the DataSet to keys that appear in
    ''' dtUpdateRewardRedeem, and collects ProductIDs from AllProductForRedeemReward. Then, if any
    ''' keys exist, it deletes the target database's existing rows for those keys: product settings,
    ''' limited to the collected products when there are any; shop links for updateToShopID; and the
    ''' mode's other child tables.
    ''' </summary>
    Public Shared Function RemoveNotUpdateRewardRedeemDataTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtUpdateRewardRedeem As DataTable, ByRef dsUpdateData As DataSet, ByVal updateToShopID As Integer, ByVal isUpdateReward As Boolean) As Integer

        Dim iIndex As Integer
        Dim columnName As String
        If isUpdateReward = True Then
            columnName = "RewardSettingID"
        Else
            columnName = "RedeemID"
        End If
        Dim ProductIDList As String
        ProductIDList = ""
        For iIndex = 0 To dsUpdateData.Tables.Count - 1
            Select Case UCase(dsUpdateData.Tables(iIndex).TableName)
                Case "REWARDPOINTSHOPLINK", "REWARDPOINTPRODUCTSETTING", "REWARDPOINTSETTINGPRICELEVEL", _
                "REDEEMPOINTSHOPLINK", "REDEEMPOINTPRODUCT", "REWARDPOINTMEMBERGROUPSETTING", "REWARDPOINTSPECIALDAYSETTING", _
                "REWARDPOINTPAYMENTSETTING", "REDEEMPOINTPAYMENTAMOUNTBUTTON"
                    ' The outer Case list covers the tables of both modes. This flag restricts
                    ' filtering to the tables of the current mode, so in reward mode the redeem
                    ' tables are kept whole, and the reverse in redeem mode.
                    Dim isManage As Boolean = False
                    If isUpdateReward = True Then
                        Select Case UCase(dsUpdateData.Tables(iIndex).TableName)
                            Case "REWARDPOINTSHOPLINK", "REWARDPOINTPRODUCTSETTING", "REWARDPOINTSETTINGPRICELEVEL", "REWARDPOINTMEMBERGROUPSETTING", "REWARDPOINTSPECIALDAYSETTING", "REWARDPOINTPAYMENTSETTING"
                                isManage = True

                        End Select
                    Else
                        Select Case UCase(dsUpdateData.Tables(iIndex).TableName)
                            Case "REDEEMPOINTSHOPLINK", "REDEEMPOINTPRODUCT", "REDEEMPOINTPAYMENTAMOUNTBUTTON"
                                isManage = True
                        End Select
                    End If
                    If isManage = True Then

                        Dim iRowIndex As Integer
                        For iRowIndex = 0 To dsUpdateData.Tables(iIndex).Rows.Count - 1
                            If iRowIndex >= dsUpdateData.Tables(iIndex).Rows.Count Then Exit For
                            Dim drs As DataRow()
                            drs = dtUpdateRewardRedeem.Select(columnName & " = " & dsUpdateData.Tables(iIndex).Rows(iRowIndex).Item(columnName))
                            If drs.Length = 0 Then
                                dsUpdateData.Tables(iIndex).Rows.RemoveAt(iRowIndex)
                                iRowIndex -= 1
                            End If
                        Next
                    End If
                ' These ProductIDs are gathered from every row without filtering, and they later
                ' limit the product-setting delete.
                Case "ALLPRODUCTFORREDEEMREWARD"
                    Dim iRowIndex As Integer
                    For iRowIndex = 0 To dsUpdateData.Tables(iIndex).Rows.Count - 1
                        ProductIDList = ProductIDList & dsUpdateData.Tables(iIndex).Rows(iRowIndex).Item("ProductID") & ", "
                    Next

            End Select
        Next
        Dim sAllRewardList As String
        sAllRewardList = ""
        ' In redeem mode, keys of rows with RedeemTypeID 2 are listed first. The loop below then
        ' adds every key, so such keys appear twice; an IN list treats the repeats as one.
        If isUpdateReward = False Then
            Dim iRowIndex As Integer
            For iRowIndex = 0 To dtUpdateRewardRedeem.Rows.Count - 1
                If dtUpdateRewardRedeem.Rows(iRowIndex).Item("RedeemTypeID") = 2 Then
                    sAllRewardList = sAllRewardList & dtUpdateRewardRedeem.Rows(iRowIndex).Item(columnName) & ", "
                End If
            Next

        End If
        For iIndex = 0 To dtUpdateRewardRedeem.Rows.Count - 1
            sAllRewardList = sAllRewardList & dtUpdateRewardRedeem.Rows(iIndex).Item(columnName) & ", "
        Next
        Dim sSQL As String
        If sAllRewardList <> "" Then
            ' Example: keys 4 and 9 in reward mode give "RewardSettingID IN (4, 9) ".
            sAllRewardList = columnName & " IN (" & Mid(sAllRewardList, 1, Len(sAllRewardList) - 2) & ") "
            If ProductIDList <> "" Then
                ProductIDList = " AND ProductID IN (" & Mid(ProductIDList, 1, Len(ProductIDList) - 2) & ") "
            Else
                ' A single space leaves the product-setting delete unrestricted by product, so it
                ' removes every product row of the listed keys.
                ProductIDList = " "
            End If
            If isUpdateReward = True Then
                sSQL = "Delete From RewardPointProductSetting"
            Else
                sSQL = "Delete From RedeemPointProduct"
            End If
            sSQL = sSQL & " Where " & sAllRewardList & ProductIDList
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)

            If isUpdateReward = True Then
                sSQL = "Delete From RewardPointShopLink"
            Else
                sSQL = "Delete From RedeemPointShopLink"
            End If
            ' Shop links are removed only for the destination shop; links to other shops for the
            ' same keys remain.
            sSQL = sSQL & " Where " & sAllRewardList & " AND ShopID = " & updateToShopID

            dbUtil.sqlExecute(sSQL, objCnn, objTrans)

            If isUpdateReward = True Then
                ' In reward mode the price-level rows are always deleted. The other child tables
                ' are cleared only when the DataSet carries a table of that name.
                sSQL = "Delete From RewardPointSettingPriceLevel Where " & sAllRewardList
                dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                If dsUpdateData.Tables.Contains("RewardPointSpecialDaySetting") Then
                    sSQL = "Delete From RewardPointSpecialDaySetting Where " & sAllRewardList
                    dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                End If
                If dsUpdateData.Tables.Contains("RewardPointPaymentSetting") Then
                    sSQL = "Delete From RewardPointPaymentSetting Where " & sAllRewardList
                    dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                End If
                If dsUpdateData.Tables.Contains("RewardPointMemberGroupSetting") Then
                    sSQL = "Delete From RewardPointMemberGroupSetting Where " & sAllRewardList
                    dbUtil.sqlExecute(sSQL, objCnn, objTrans)
                End If
            Else
                If dsUpdateData.Tables.Contains("RedeemPointPaymentAmountButton") Then
                    sSQL = "Delete From RedeemPointPaymentAmountButton Where " & sAllRewardList
                    dbUtil.sqlExecute(sSQL, objCnn, objTrans)

                End If
            End If


        End If
    End Function
    ''' <summary>
    ''' Removes the links between updateToShopID and each setting listed in
    ''' dtDeleteRewardInThisShop, then marks Deleted = 1 on every reward or redeem setting that is
    ''' left with no shop link at all. The link delete must run first so that a setting whose only
    ''' link was this shop is flagged in the same call. Example: reward 5 is linked only to shop 2;
    ''' a call for shop 2 listing 5 removes the link, and then 5 is marked deleted.
    ''' </summary>
    Public Shared Function SetDeleteRewardRedeemNotInAllShopLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtDeleteRewardInThisShop As DataTable, ByVal updateToShopID As Integer, ByVal isUpdateReward As Boolean) As Integer
        Dim columnName As String
        Dim mainTableName As String
        Dim subTableName As String
        If isUpdateReward = True Then
            mainTableName = "RewardPointSetting"
            columnName = "RewardSettingID"
            subTableName = "RewardPointShopLink"
        Else
            mainTableName = "RedeemPointSetting"
            columnName = "RedeemID"
            subTableName = "RedeemPointShopLink"
        End If
        Dim sRedeemList As String
        sRedeemList = ""
        Dim iIndex As Integer
        For iIndex = 0 To dtDeleteRewardInThisShop.Rows.Count - 1
            sRedeemList = sRedeemList & dtDeleteRewardInThisShop.Rows(iIndex).Item(columnName) & ", "
        Next
        Dim sSQL As String
        If sRedeemList <> "" Then
            sRedeemList = Mid(sRedeemList, 1, Len(sRedeemList) - 2)
            sSQL = "Delete From " & subTableName & " Where ShopID = " & updateToShopID & " AND " & columnName & " IN (" & sRedeemList & ") "
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        End If

        ' The LEFT OUTER JOIN keeps settings without a matching link row, and "IS NULL" selects
        ' exactly those. The check covers the whole main table, not only the settings passed in,
        ' so any setting already without links is also marked.
        sSQL = "Select r." & columnName & " From " & mainTableName & " r LEFT OUTER JOIN " & subTableName & " rs ON " & _
        " r." & columnName & " = rs." & columnName & " Where rs." & columnName & " IS NULL "
        Dim dt As DataTable
        dt = dbUtil.List(sSQL, objCnn, objTrans)
        sRedeemList = ""
        For iIndex = 0 To dt.Rows.Count - 1
            sRedeemList = sRedeemList & dt.Rows(iIndex).Item(columnName) & ", "
        Next
        If sRedeemList <> "" Then
            sRedeemList = Mid(sRedeemList, 1, Len(sRedeemList) - 2)
            sSQL = "Update " & mainTableName & " Set Deleted = 1 Where " & columnName & " IN (" & sRedeemList & ") "
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        End If

    End Function


End Class
