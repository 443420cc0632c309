' Looks up stock order status rows from the "STOCK_ORDER_STATUS" parameter list, mapping between
' status enum values, row IDs and row fields. The DataView is loaded once, on first use, and
' shared by all callers; each lookup overwrites its RowFilter before reading.
Imports System.Reflection

Public Class clsStockOrderStatusVar
    Private Shared _dtvView As DataView
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' On failure _dtvView stays Nothing, so the next call retries the load.
            _dtvView = typConnection.prmParameters.GetParamDataView("STOCK_ORDER_STATUS", True, False)
        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Shared Function GetValue(eType As StockOrderStatus, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Value) As String
        Dim sRet As String = ""

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then Return ""

            ' The enum concatenates as its number, so a status with value 3 filters on "NumField1
            ' = 3". The column read is named after eField, and a missing row returns "".
            _dtvView.RowFilter = "NumField1 = " & eType
            If _dtvView.Count > 0 Then
                sRet = _dtvView.Item(0).Item(eField.ToString)
            End If

        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function

    Public Shared Function GetEnumValue(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As StockOrderStatus
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then Exit Function

            ' Filters by row ID and returns that row's NumField1 as the status. With no row or on
            ' error, the function ends without Return, giving the enum's zero value.
            _dtvView.RowFilter = "ID = " & lID
            If _dtvView.Count > 0 Then
                Return CInt(_dtvView.Item(0).Item("NumField1"))
            End If
        Catch eError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try
    End Function


End Class
