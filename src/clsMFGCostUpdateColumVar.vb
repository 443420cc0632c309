' Looks up rows of two parameter tables, MFG_COST_UPDATE_COLUMNS and MFG_COST_UPDATE_GROUPS,
' through a DataView cached in a shared field of each class. Every GetValue or GetEnumValue call
' loads the view through LoadData on first use, then sets the view's RowFilter and reads the first
' matching row. GetValue maps an enum member to one column of its row, and GetEnumValue maps a row
' ID back to the enum stored in NumField1. Errors go to the connection's error handler instead of
' propagating, so callers receive an empty string or the enum's zero value.
Imports System.Reflection
Imports DBConnector
Imports CommonLibrary.General.Utils

Imports ManageParameters

Public Class clsMFGCostUpdateColumVar
	''' <summary>
	''' Shared by both lookups and kept once loaded; the last call leaves its RowFilter in place, so
	''' each lookup sets its own filter before reading.
	''' </summary>
	Private Shared _dtvView As DataView

	' LoadData	
	' Load View
	Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
		Try
			' If the load fails, the field stays Nothing and the next lookup tries the load again.
			_dtvView = typConnection.prmParameters.GetParamDataView("MFG_COST_UPDATE_COLUMNS", True)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Shared Function GetValue(ByVal eUpdateColumn As DBStructure.eMFGCostUpdateColumn, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
		Dim strValue As String = ""
		Try
			If _dtvView Is Nothing Then
				LoadData(typConnection)
			End If

			' This second check covers a failed load, which returns an empty string instead of
			' filtering a missing view.
			If _dtvView Is Nothing Then Return ""

			' The enum is joined in as its numeric value, so a member worth 3 gives the filter
			' NumField1 = 3.
			_dtvView.RowFilter = "NumField1 = " & eUpdateColumn

			If _dtvView.Count > 0 Then
				' eField.ToString gives the member name, so the default ReturnTypes.Description
				' reads the column named Description; if several rows share a NumField1, only the
				' first is read.
				strValue = _dtvView(0).Item(eField.ToString)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		GetValue = strValue
	End Function

       Public Shared Function GetEnumValue(lStatusID As Long, ByVal typConnection As clsConnectionVars) As eMFGCostUpdateColumn
           Dim strParamValue As eMFGCostUpdateColumn

           Try
               If _dtvView Is Nothing Then
                   LoadData(typConnection)
               End If

               ' Returning Nothing from a function typed as an enum yields its zero value, which
               ' is the same result as when no row has the given ID.
               If _dtvView Is Nothing Then Return Nothing

               _dtvView.RowFilter = "ID = " & lStatusID

               If _dtvView.Count > 0 Then
                   ' This is the reverse of GetValue: the row found by ID gives back its NumField1
                   ' number as the enum.
                   strParamValue = _dtvView(0).Item("NumField1")
               End If

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return strParamValue
       End Function
   End Class

   ''' <summary>
   ''' Uses the same scheme as the class above, with its own cached view over
   ''' MFG_COST_UPDATE_GROUPS, so the two caches load and filter independently.
   ''' </summary>
   Public Class clsMFGCostUpdateGroupVar
       '*** Created 20240718

       Private Shared _dtvView As DataView

       ' LoadData	
       ' Load View
       Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
           Try
               _dtvView = typConnection.prmParameters.GetParamDataView("MFG_COST_UPDATE_GROUPS", True)
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
       End Sub

       Public Shared Function GetValue(ByVal eUpdateColumn As DBStructure.eMFGCostUpdateGroup, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
           Dim strValue As String = ""
           Try
               If _dtvView Is Nothing Then
                   LoadData(typConnection)
               End If

               If _dtvView Is Nothing Then Return ""

               _dtvView.RowFilter = "NumField1 = " & eUpdateColumn

               If _dtvView.Count > 0 Then
                   strValue = _dtvView(0).Item(eField.ToString)
               End If

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           GetValue = strValue
       End Function

       Public Shared Function GetEnumValue(lStatusID As Long, ByVal typConnection As clsConnectionVars) As eMFGCostUpdateGroup
           Dim strParamValue As eMFGCostUpdateGroup

           Try
               If _dtvView Is Nothing Then
                   LoadData(typConnection)
               End If

               If _dtvView Is Nothing Then Return Nothing

               _dtvView.RowFilter = "ID = " & lStatusID

               If _dtvView.Count > 0 Then
                   strParamValue = _dtvView(0).Item("NumField1")
               End If

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return strParamValue
       End Function
   End Class
