''' <summary>
''' Maps between ePurchaseOrderType values and rows of the PURCHASE_ORDER_TYPE parameter list, using
''' the same lazily loaded shared DataView and RowFilter pattern as clsPurchaseCreditStatusVar, with
''' NumField1 holding the enum value and ID the row key. Its view is separate from that class's, so
''' each loads its own list.
''' </summary>
Public Class clsPurchaseCreditTypeVar
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("PURCHASE_ORDER_TYPE", True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' eStatus is an ePurchaseOrderType despite the name; its numeric value becomes the NumField1
    ''' filter, and eField's name picks the column returned, or an empty string when nothing
    ''' matches.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As ePurchaseOrderType, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
        Dim sField As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""

            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                sField = _dtvView(0)(eField.ToString)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sField
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As ePurchaseOrderType
        Dim eStatus As ePurchaseOrderType
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            ' If the list cannot be loaded the lookup falls back to SundryOrder; an unmatched ID
            ' instead gives the enum's default value.
            If _dtvView Is Nothing Then Return ePurchaseOrderType.SundryOrder

            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then
                eStatus = _dtvView(0)("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eStatus
    End Function
End Class
