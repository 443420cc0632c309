''' <summary>
''' Looks up purchase credit statuses in the PURCHASE_CREDIT_STATUS parameter list, translating
''' between ePurchaseCreditStatus values (held in NumField1), status row IDs and display fields. The
''' list is loaded once into a shared DataView on first use and kept for the process; every lookup
''' sets the view's RowFilter and reads its first matching row.
''' </summary>
Public Class clsPurchaseCreditStatusVar
    ''' <summary>
    ''' Stays Nothing until the first lookup calls LoadData; the RowFilter left by one call remains
    ''' set until the next call replaces it.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("PURCHASE_CREDIT_STATUS", True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the column named by eField's name, so ReturnTypes.Description reads the Description
    ''' column; an unknown status or a failed load gives an empty string.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As ePurchaseCreditStatus, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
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

    ''' <summary>
    ''' An ID with no matching row returns the enum's default value, while a failed load returns
    ''' Entered.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As ePurchaseCreditStatus
        Dim eStatus As ePurchaseCreditStatus
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ePurchaseCreditStatus.Entered

            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then
                eStatus = _dtvView(0)("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eStatus
    End Function

    ''' <summary>
    ''' An unmatched status, or any error raised during the lookup, returns 0.
    ''' </summary>
    Public Shared Function GetStatusID(ByVal eStatus As ePurchaseCreditStatus, ByVal typConnection As clsConnectionVars) As Long
        Dim lStatusID As Long
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                lStatusID = _dtvView(0)("ID")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lStatusID
    End Function
End Class
