''' <summary>
''' Caches the SALES_ORDER_PHYSICAL_STATUS parameter list in one shared DataView and answers three
''' lookups against it. GetStatus returns a chosen field of a status by ID, GetStatusID returns the
''' ID whose NumField1 matches an eSalesOrdPhysicalStatus value, and GetEnumValue returns the enum
''' stored in NumField1 for an ID. Each lookup sets RowFilter on the shared view before reading, so
''' one call's filter never affects the next, but the view stays filtered afterwards. Creating an
''' instance reloads the cache, and GetStatusID and GetEnumValue also load it on first use, while
''' GetStatus does not.
''' </summary>
Public Class clsSalesOrderPhysicalStatusVariables

#Region " Variables "

	''' <summary>
	''' Shared by every instance and call, and Nothing until LoadData succeeds.
	''' </summary>
	Private Shared _dtvData As DataView = Nothing

#End Region

#Region " Constructors/Destructors "

	''' <summary>
	''' Each new instance replaces the shared cache, so constructing one refreshes the data for all
	''' callers.
	''' </summary>
	Public Sub New(ByVal typConnection As clsConnectionVars)

		Try
			LoadData(typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try

	End Sub

	Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

		Try
			_dtvData = typConnection.prmParameters.GetParamDataView("SALES_ORDER_PHYSICAL_STATUS", True, False)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try

	End Sub

#End Region

#Region " Functions "

	Public Shared Function GetStatus(ByVal lStatusID As Long, ByVal eReturnField As ManageParameters.ReturnTypes, _
									  ByVal typConnection As clsConnectionVars) As String
		Dim strReturn As String : strReturn = ""

		Try
			With _dtvData
				' If _dtvData is still Nothing, the With block throws, the handler is called and
				' an empty string is returned.
				.RowFilter = " [ID] = " & lStatusID
				' Only a single exact match is read. No match, duplicate IDs, or a return type not
				' listed below all return an empty string.
				If .Count = 1 Then
					Select Case eReturnField

						Case ManageParameters.ReturnTypes.Description
							strReturn = .Item(0).Item("Description").ToString

						Case ManageParameters.ReturnTypes.ID
							strReturn = .Item(0).Item("ID").ToString

						Case ManageParameters.ReturnTypes.NumField1
							strReturn = .Item(0).Item("NumField1").ToString

						Case ManageParameters.ReturnTypes.NumField2
							strReturn = .Item(0).Item("NumField2").ToString

						Case ManageParameters.ReturnTypes.NumField3
							strReturn = .Item(0).Item("NumField3").ToString

						Case ManageParameters.ReturnTypes.NumField4
							strReturn = .Item(0).Item("NumField4").ToString

						Case ManageParameters.ReturnTypes.NumField5
							strReturn = .Item(0).Item("NumField5").ToString

						Case ManageParameters.ReturnTypes.FlagField1
							strReturn = .Item(0).Item("FlagField1").ToString

						Case ManageParameters.ReturnTypes.FlagField2
							strReturn = .Item(0).Item("FlagField2").ToString

						Case ManageParameters.ReturnTypes.FlagField3
							strReturn = .Item(0).Item("FlagField3").ToString

						Case ManageParameters.ReturnTypes.FlagField4
							strReturn = .Item(0).Item("FlagField4").ToString

						Case ManageParameters.ReturnTypes.FlagField5
							strReturn = .Item(0).Item("FlagField5").ToString

						Case ManageParameters.ReturnTypes.TextField1
							strReturn = .Item(0).Item("TextField1").ToString

						Case ManageParameters.ReturnTypes.TextField2
							strReturn = .Item(0).Item("TextField2").ToString

						Case ManageParameters.ReturnTypes.TextField3
							strReturn = .Item(0).Item("TextField3").ToString

						Case ManageParameters.ReturnTypes.TextField4
							strReturn = .Item(0).Item("TextField4").ToString

						Case ManageParameters.ReturnTypes.TextField5
							strReturn = .Item(0).Item("TextField5").ToString

					End Select
				End If

			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try

		Return strReturn

	End Function

	' returns ID for Enum
	Public Shared Function GetStatusID(ByVal eStatus As eSalesOrdPhysicalStatus, _
									  ByVal typConnection As clsConnectionVars) As Long
		Dim lReturn As Long
		Try

			If _dtvData Is Nothing Then
				LoadData(typConnection)
			End If
			If _dtvData Is Nothing Then Return lReturn
			' NumField1 holds the enum's numeric value. When several rows share it, the first in
			' view order wins, and no match leaves the return at 0.
			_dtvData.RowFilter = "NumField1 = " & eStatus
			If _dtvData.Count > 0 Then
				lReturn = CLng(_dtvData.Item(0).Item("ID"))
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try

		Return lReturn
	End Function

	' returns Enum for ID
	Public Shared Function GetEnumValue(ByVal lStatusID As Long, _
									  ByVal typConnection As clsConnectionVars) As eSalesOrdPhysicalStatus
		' Cancelled is returned when the cache cannot load, the ID is not found or an error
		' occurs.
		Dim eReturn As eSalesOrdPhysicalStatus = eSalesOrdPhysicalStatus.Cancelled
		Try
			If _dtvData Is Nothing Then
				LoadData(typConnection)
			End If
			If _dtvData Is Nothing Then Return eReturn

			_dtvData.RowFilter = "ID = " & lStatusID
			If _dtvData.Count > 0 Then
				' NumField1 is read as an Integer before the cast, so a number matching no enum
				' member is still returned as that number.
				eReturn = CType(CInt(_dtvData.Item(0).Item("NumField1")), eSalesOrdPhysicalStatus)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try

		Return eReturn
	End Function

#End Region

End Class
