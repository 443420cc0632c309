' Resolves cost display method enum values to and from rows of the COST_DISPLAY_METHOD parameter
' list, which is loaded once into a shared DataView on first use. GetValue matches the enum's
' numeric value against NumField1, and GetEnumValue matches a row ID and reads NumField1 back, so
' both directions depend on NumField1 holding the enum number.
Imports DBConnector.DBCommonFunctions

Public Class clsCostDisplayMethodVar
    Private Shared _dtvView As DataView

    ''' <summary>
    ''' If loading throws, the handler is told and the view stays Nothing, so the next lookup tries
    ''' again.
    ''' </summary>
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("COST_DISPLAY_METHOD", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eType As EnumCostDiplayMethod, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
        Dim RV As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            ' The filter stays on the shared view after returning, so every lookup sets its own
            ' first; an enum value of 3 gives NumField1 = 3.
            _dtvView.RowFilter = "NumField1 = " & Val(eType)
            If _dtvView.Count > 0 Then RV = CStr(_dtvView(0)(eField.ToString))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return RV
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As EnumCostDiplayMethod
        Dim RV As EnumCostDiplayMethod = 0 ' most common result
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Exit Function
            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then RV = CType(_dtvView(0)("NumField1"), EnumCostDiplayMethod)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return RV
    End Function

End Class
