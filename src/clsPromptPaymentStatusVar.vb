' Translates between ePromptPaymentStatus values and PROMPT_PAYMENT_STATUS parameter rows, whose
' NumField1 column holds the enum value. A shared DataView is loaded by whichever lookup runs
' first, kept, and not reloaded afterwards. Each lookup resets its RowFilter, so the view's filter
' reflects only the last call.
Imports ManageParameters

Public Class clsPromptPaymentStatusVar

	Private Shared _dtvView As DataView

	Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

		Try
			_dtvView = typConnection.prmParameters.GetParamDataView("PROMPT_PAYMENT_STATUS", True, False)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
												  ex, _
												  MsgBoxStyle.Critical)
		End Try

	End Sub


	Public Shared Function GetValue(ByVal eStatus As ePromptPaymentStatus, _
									 ByVal typConnection As clsConnectionVars, _
									 Optional ByVal eField As ReturnTypes = ReturnTypes.ID) As String

		GetValue = ""

		Try
			If _dtvView Is Nothing Then LoadData(typConnection)
			If _dtvView Is Nothing Then Return ""

			' Returns the column named by eField from the first matching row, or "" when no row
			' matches or loading failed.
			_dtvView.RowFilter = "NumField1 = " & eStatus

			If _dtvView.Count > 0 Then
				GetValue = _dtvView.Item(0).Item(eField.ToString)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
												  ex, _
												  MsgBoxStyle.Critical)
		End Try

	End Function

	Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As ePromptPaymentStatus

		GetEnumValue = Nothing

		Try
			If _dtvView Is Nothing Then LoadData(typConnection)
			If _dtvView Is Nothing Then Return Nothing

			' No match leaves the result as Nothing, which is 0 for the enum.
			_dtvView.RowFilter = "ID = " & lStatusID

			If _dtvView.Count > 0 Then
				GetEnumValue = _dtvView.Item(0).Item("NumField1")
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
												  ex, _
												  MsgBoxStyle.Critical)
		End Try

	End Function


End Class
