' Resolves yes and no values against the YESNO parameter list, cached in a shared DataView that
' the first lookup loads. GetValue and GetEnumValue convert between the YesNoType number in
' NumField1 and a row's fields, and Yes and No build on GetValue to return the database ID of the
' matching row. Unlike the sibling lookups, the connection comes first in each parameter list.
Imports DBConnector.DBCommonFunctions

Public Class clsYesNoVar
  Private Shared _dtvView As DataView

  Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
    Try
      _dtvView = typConnection.prmParameters.GetParamDataView("YESNO", True, False)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Public Shared Function GetValue(ByVal typConnection As clsConnectionVars, ByVal eStatus As DBConnector.YesNoType, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
    Dim RV As String = ""
    Try
      If _dtvView Is Nothing Then LoadData(typConnection)
      If _dtvView Is Nothing Then Return ""
      ' The filter is left on the shared view, so each call sets it again before reading the first
      ' match.
      _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
      If _dtvView.Count > 0 Then RV = CStr(_dtvView(0)(eField.ToString))
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return RV
  End Function

  Public Shared Function GetEnumValue(ByVal typConnection As clsConnectionVars, ByVal lStatusID As Long) As DBConnector.YesNoType
    ' No is returned when the view cannot load, the ID is missing, or the lookup throws.
    Dim RV As DBConnector.YesNoType = DBConnector.YesNoType.No ' most common result
    Try
      If _dtvView Is Nothing Then LoadData(typConnection)
      If _dtvView Is Nothing Then Return DBConnector.YesNoType.No
      _dtvView.RowFilter = "ID = " & lStatusID
      If _dtvView.Count > 0 Then RV = CType(_dtvView(0)("NumField1"), DBConnector.YesNoType)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return RV
  End Function

  Public Shared Function Yes(ByVal typConnection As clsConnectionVars) As Long
    Try
      ' GetValue gives the ID as text, for example "17", which Val and CLng turn into 17; an empty
      ' result from a failed lookup becomes 0.
      Return CLng(Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)))
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return 0
  End Function

  Public Shared Function No(ByVal typConnection As clsConnectionVars) As Long
    Try
      Return CLng(Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.No, ManageParameters.ReturnTypes.ID)))
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return 0
  End Function
End Class
