' Translates interval type enum values to and from the INTERVAL parameter list, cached in a shared
' DataView that the first lookup loads. GetValue filters on NumField1 equal to the enum number and
' returns the named column of the first match as text, or an empty string; GetEnumValue filters on
' ID and casts the first match's NumField1 to the enum.
Imports DBConnector.DBCommonFunctions
Public Class clsIntervalVar
	Private Shared _dtvView As DataView

	Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
		Try
			_dtvView = typConnection.prmParameters.GetParamDataView("INTERVAL", True, False)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Shared Function GetValue(ByVal eType As EnumIntervalType, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
		Dim RV As String = ""
		Try
			If _dtvView Is Nothing Then LoadData(typConnection)
			If _dtvView Is Nothing Then Return ""
			_dtvView.RowFilter = "NumField1 = " & CInt(eType)
			If _dtvView.Count > 0 Then RV = CStr(_dtvView(0)(eField.ToString))
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return RV
	End Function

	Public Shared Function GetEnumValue(ByVal lIntervalID As Long, ByVal typConnection As clsConnectionVars) As EnumIntervalType
		' Left at the enum's zero value, which is returned when the view cannot load, no row has
		' the ID, or the lookup throws.
		Dim RV As EnumIntervalType ' most common result
		Try
			If _dtvView Is Nothing Then LoadData(typConnection)
			If _dtvView Is Nothing Then Exit Function
			_dtvView.RowFilter = "ID = " & lIntervalID
			If _dtvView.Count > 0 Then RV = CType(_dtvView(0)("NumField1"), EnumIntervalType)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return RV
	End Function
End Class
