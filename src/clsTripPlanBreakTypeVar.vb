Imports ManageParameters.ManageParameters
Imports System.Reflection

''' <summary>
''' Caches the TRIP_PLAN_BREAK_TYPE parameter rows in one shared view. GetValue and GetEnumValue
''' both set its RowFilter before reading, so each read depends on the filter set just before it.
''' </summary>
Public Class clsTripPlanBreakTypeVar

	'---------------------------------------------------------------------------------------
	' Procedure	: clsTripPlanBreakTypeVar
	' Purpose	: Wrapper for TRIP_PLAN_BREAK_TYPE parameter.
	'---------------------------------------------------------------------------------------
	Private Shared _dtvView As DataView

	'---------------------------------------------------------------------------------------
	' Procedure	: LoadData
	' Purpose	: Loads the break type data into the cache.
	'---------------------------------------------------------------------------------------
	Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

		' If loading throws, _dtvView stays Nothing, and the next call tries to load again.
		Try
            ' Get the break types and lexicon values
            _dtvView = typConnection.prmParameters.GetParamDataView("TRIP_PLAN_BREAK_TYPE", True, False)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	'---------------------------------------------------------------------------------------
	' Procedure	: GetValue
	' Purpose	: Returns the specified value from parameters based on passed Break Type.
	'---------------------------------------------------------------------------------------
	Public Shared Function GetValue(ByVal eBreakType As eTripPlanBreakType, _
									ByVal typConnection As clsConnectionVars, _
                                    Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String

		Dim sValue As String = ""

		Try
			' Check if the break type values are loaded
			If _dtvView Is Nothing Then LoadData(typConnection)

			' Check again to make sure its loaded
			If _dtvView Is Nothing Then Return ""

			_dtvView.RowFilter = "NumField1 = " & eBreakType

			' load the value we want
			If _dtvView.Count > 0 Then
				' The name of the eField enum member is used as the column name, so each member
				' must match a column in the view.
				sValue = _dtvView.Item(0)(eField.ToString)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sValue
	End Function

	''' <summary>
	''' Reverse lookup from a parameter row ID to its break type via NumField1. Returns the enum's
	''' default value when nothing is loaded, no row matches, or an error occurs.
	''' </summary>
	Public Shared Function GetEnumValue(ByVal lBreakTypeID As Long, _
										ByVal typConnection As clsConnectionVars) As eTripPlanBreakType

		Dim enumBreakType As eTripPlanBreakType

		Try
			' Check if the break type values are loaded
			If _dtvView Is Nothing Then LoadData(typConnection)

			' Check again to make sure its loaded
			If _dtvView Is Nothing Then Return Nothing

			_dtvView.RowFilter = "ID = " & lBreakTypeID

			' load the value we want
			If _dtvView.Count > 0 Then
				enumBreakType = _dtvView.Item(0)("NumField1")
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return enumBreakType
	End Function

End Class
