' Looks up payment status rows in the PAYMENT_STATUS parameter list by the status number held in
' NumField1 and returns a chosen field as text. The list is kept in a DataView shared by all
' instances, and the constructor refetches it only when none is held yet or the current language
' differs from the one it was loaded for. GetValue reads that shared view without reloading, so a
' language change is picked up at the next construction.
Imports DBConnector.DBCommonFunctions

Public Class clsPaymentStatusVar

       ''' <summary>
       ''' These numbers must equal the NumField1 values of the parameter rows, since GetValue
       ''' filters on them.
       ''' </summary>
       Public Enum ePaymentStatus
           NotPaid = 1
           Partially_Paid = 2
           Paid = 3
           Cancelled = 4
           Corrected = 5
       End Enum

	Private Shared dtvDataview As DataView ' last used language
	Private Shared lLastLanguageID As Long
	Private _typConnection As clsConnectionVars
	Public Sub New(ByVal typConnection As clsConnectionVars)
		Try
			_typConnection = typConnection

			LoadData()
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub LoadData()
		Try
			' Upload the relevant list if the language has changed
			If dtvDataview Is Nothing Or lLastLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
				' Recording the language with the fetch means later constructions under the same
				' language reuse the view instead of querying again.
				lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
				dtvDataview = _typConnection.prmParameters.GetParamDataView("PAYMENT_STATUS", True, False)
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub  'LoadData

	Public Function GetValue(ByVal eStatus As ePaymentStatus, ByVal eReturnField As ManageParameters.ReturnTypes) As String
		Dim sReturn As String = ""
		Try
			' This is the shared view itself, not a copy, so the filter set here stays on it for
			' every instance.
			Dim vwToLoop As DataView = dtvDataview
			vwToLoop.RowFilter = " [Numfield1] = " & Val(eStatus)
			' Only exactly one match counts; no rows or several rows leave the empty string, and
			' ToString turns a null cell into an empty string too.
			If vwToLoop.Count = 1 Then
				Select Case eReturnField
					Case ManageParameters.ReturnTypes.Description : sReturn = vwToLoop(0)("Description").ToString
					Case ManageParameters.ReturnTypes.ID : sReturn = vwToLoop(0)("ID").ToString
					Case ManageParameters.ReturnTypes.NumField1 : sReturn = vwToLoop(0)("NumField1").ToString
					Case ManageParameters.ReturnTypes.NumField2 : sReturn = vwToLoop(0)("NumField2").ToString
					Case ManageParameters.ReturnTypes.NumField3 : sReturn = vwToLoop(0)("NumField3").ToString
					Case ManageParameters.ReturnTypes.NumField4 : sReturn = vwToLoop(0)("NumField4").ToString
					Case ManageParameters.ReturnTypes.NumField5 : sReturn = vwToLoop(0)("NumField5").ToString
					Case ManageParameters.ReturnTypes.FlagField1 : sReturn = vwToLoop(0)("FlagField1").ToString
					Case ManageParameters.ReturnTypes.FlagField2 : sReturn = vwToLoop(0)("FlagField2").ToString
					Case ManageParameters.ReturnTypes.FlagField3 : sReturn = vwToLoop(0)("FlagField3").ToString
					Case ManageParameters.ReturnTypes.FlagField4 : sReturn = vwToLoop(0)("FlagField4").ToString
					Case ManageParameters.ReturnTypes.FlagField5 : sReturn = vwToLoop(0)("FlagField5").ToString
					Case ManageParameters.ReturnTypes.TextField1 : sReturn = vwToLoop(0)("TextField1").ToString
					Case ManageParameters.ReturnTypes.TextField2 : sReturn = vwToLoop(0)("TextField2").ToString
					Case ManageParameters.ReturnTypes.TextField3 : sReturn = vwToLoop(0)("TextField3").ToString
					Case ManageParameters.ReturnTypes.TextField4 : sReturn = vwToLoop(0)("TextField4").ToString
					Case ManageParameters.ReturnTypes.TextField5 : sReturn = vwToLoop(0)("TextField5").ToString
				End Select
			End If
			vwToLoop = Nothing
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturn
	End Function
End Class
