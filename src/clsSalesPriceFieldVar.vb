''' <summary>
''' Caches the SALES_PRICE_FIELD parameter rows in one shared DataView and answers lookups against
''' it in both directions. GetValue maps an enum member, matched on NumField1, to a column of its
''' row, while GetEnumValue maps a row ID back to the enum stored in NumField1. Both load the view
''' lazily on first use and replace its RowFilter before reading the first match.
''' </summary>
Public Class clsSalesPriceFieldVar
    ''' <summary>
    ''' Stays Nothing if loading fails, so the next lookup retries LoadData.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("SALES_PRICE_FIELD", True)
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eStatus As DBStructure.eSalesPriceField, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Value) As String
        GetValue = ""
        Try
            If _dtvView Is Nothing Then
                Call LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then GetValue = "" : Exit Function
            ' The enum concatenates as its number, e.g. value 3 gives "NumField1 = 3".
            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                ' The column is named by eField, "Value" by default; without a match the result
                ' stays "".
                GetValue = _dtvView(0)(eField.ToString)
            End If
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As DBStructure.eSalesPriceField
        ' OrderDate is returned when loading fails, no ID matches, or an error is reported.
        GetEnumValue = DBStructure.eSalesPriceField.OrderDate
        Try
            If _dtvView Is Nothing Then
                Call LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then GetEnumValue = DBStructure.eSalesPriceField.OrderDate : Exit Function
            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then
                GetEnumValue = _dtvView(0)("NumField1")
            End If
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
