' Stand-in for the outside pRoMiSe_AdditionalManageData customer add-on module. Its real work cannot be rebuilt here:
' these functions only let the callers run. They report success, add nothing to the DataSet and set the text to "".
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace pRoMiSe_AdditionalManageData

    Public Class pRoMiSeAdditionalManageData

        Public Shared Function ExportAdditionalDataToDataSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dataType As Integer,
                                                             ByVal fromShopID As Integer, ByVal toShopID As Integer, ByVal dateFrom As String,
                                                             ByVal dateTo As String, ByVal dsData As DataSet, ByRef additionalDataTypeText As String) As Boolean
            additionalDataTypeText = ""
            Return True
        End Function

        Public Shared Function ImportAdditionalDataFromDataSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction,
                                                               ByVal serverTime As String, ByVal dsData As DataSet, ByRef resultText As String) As Boolean
            resultText = ""
            Return True
        End Function

    End Class

End Namespace
