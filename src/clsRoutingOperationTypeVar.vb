''' <summary>
''' Translates routing operation types between enum values and rows of the ROUTING_OPERATION_TYPE
''' parameter list. Both lookups load the list into one shared DataView on first use and then narrow
''' it with a RowFilter. GetValue matches NumField1 to the enum's integer; GetEnumValue matches the
''' row ID and returns that row's NumField1. Each call overwrites the shared filter before reading.
''' </summary>
Public Class clsRoutingOperationTypeVar
	Private Shared _dtvView As DataView

	Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
		Try
			' If loading throws, the error is reported and _dtvView stays Nothing, so the next
			' lookup tries to load again.
			_dtvView = typConnection.prmParameters.GetParamDataView("ROUTING_OPERATION_TYPE", True, False)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Shared Function GetValue(ByVal eStatus As eRoutingOperationType, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
		Dim sDescription As String = String.Empty
		Try
			If _dtvView Is Nothing Then LoadData(typConnection)
			If _dtvView Is Nothing Then
				Return ""
			End If
			_dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
			If _dtvView.Count > 0 Then
				' The column is chosen by the enum member's name, so ReturnTypes.Description reads
				' the Description column; if no row matches, the empty string is returned.
				sDescription = _dtvView(0)(eField.ToString())
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sDescription
	End Function

	Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eRoutingOperationType
		Dim RoutingOperationType As eRoutingOperationType
		Try
			If _dtvView Is Nothing Then LoadData(typConnection)
			If _dtvView Is Nothing Then Return eRoutingOperationType.FreeComment
			_dtvView.RowFilter = "ID = " & lStatusID
			' With no matching ID the variable keeps its default, the enum's zero value, while a
			' failed load returns FreeComment instead.
			If _dtvView.Count > 0 Then
				RoutingOperationType = CInt(_dtvView(0)("NumField1"))
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return RoutingOperationType
	End Function

End Class
