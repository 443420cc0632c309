Option Strict Off
Option Explicit On

Imports ManageParameters

''' <summary>
''' Looks up WORK_DIARY_STATUS parameter rows through one shared view, which is loaded on first use
''' and kept for the life of the process.
''' </summary>
Public Class clsWorkDiaryStatusVar
#Region "Class Variables"
	''' <summary>
	''' Shared by every caller. Each lookup overwrites its RowFilter before reading, so no lookup
	''' relies on the filter left by an earlier one.
	''' </summary>
	Private Shared _dtvView As DataView
#End Region

#Region "Public / Shared Functions"
#Region "Load Data"
	''' <summary>
	''' If loading fails, the handler is called and _dtvView stays Nothing, so the next lookup tries
	''' to load again.
	''' </summary>
	Private Shared Sub LoadData(typConnection As clsConnectionVars)
		Try
			_dtvView = typConnection.prmParameters.GetParamDataView("WORK_DIARY_STATUS", True, False)

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub
#End Region

#Region "Get Value"
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Takes an enumeration representing the Work Diary Status and returns
	''' the short description for the Work Diary Status.
	''' </summary>
	''' <param name="eField">The data field to be retrieved. Please refer to 
	''' <see cref=" ManageParameters.ReturnTypes">Manage Parameters
	'''	</see> for all other options available.
	''' </param>
	''' <param name="typConnection">The connection settings used to Get the Value.</param>
	''' -----------------------------------------------------------------------------
	Public Overloads Shared Function GetValue(eStatus As eWorkDiaryStatus, typConnection As clsConnectionVars, _
	 Optional eField As ReturnTypes = ReturnTypes.Code) As String

		Dim sValue As String = ""

		Try
			If _dtvView Is Nothing Then
				LoadData(typConnection)
			End If

			If _dtvView Is Nothing Then Return ""

			' NumField1 holds the numeric enum value, and concatenation writes the number. For
			' example, a value of 3 gives "NumField1 = 3".
			_dtvView.RowFilter = "NumField1 = " & eStatus


			If _dtvView.Count > 0 Then
				' The column is chosen by the ReturnTypes member name, so those names must match
				' column names in the view. A DBNull here throws, and the caller gets "".
				sValue = CStr(_dtvView.Item(0)(eField.ToString))
			End If

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try

		Return sValue
	End Function
#End Region

#Region "Get Enum Value"
	''' -----------------------------------------------------------------------------
	''' <summary>
	'''		Takes the ID of the Work Diary Day Status and returns the enumeration.
	''' </summary>
	''' <param name="lStatusID">The ID for which Work Diary Status is required.</param>
	''' <param name="typConnection">Database Connection.</param>
	''' -----------------------------------------------------------------------------
	Public Shared Function GetEnumValue(lStatusID As Long, typConnection As clsConnectionVars) As eWorkDiaryStatus

		' Entered is returned when the load fails, the ID is not found, or an exception occurs.
		Dim eStatus As eWorkDiaryStatus = eWorkDiaryStatus.Entered

		Try
			If _dtvView Is Nothing Then
				LoadData(typConnection)
			End If

			If _dtvView Is Nothing Then Return eWorkDiaryStatus.Entered

			_dtvView.RowFilter = "ID = " & lStatusID

			If _dtvView.Count > 0 Then
				' Option Strict Off lets the Integer convert to the enum implicitly.
				eStatus = CInt(_dtvView.Item(0)("NumField1"))
			End If

		Catch Ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
		End Try

		Return eStatus
	End Function
#End Region

#End Region
End Class
