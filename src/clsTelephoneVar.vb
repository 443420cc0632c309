' Maps telephone type enum values to and from the TELEPHONE_TYPE parameter list held in a shared
' DataView loaded on first use. Unlike the other lists, the enum number is kept in FlagField1, so
' GetValue filters on it and GetEnumValue reads it back from the row with the given ID.
Imports DBConnector.DBCommonFunctions
Public Class clsTelephoneVar

 Private Shared _dtvView As DataView

  Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
    Try
      _dtvView = typConnection.prmParameters.GetParamDataView("TELEPHONE_TYPE", True, False)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Public Shared Function GetValue(ByVal eType As TelephoneType, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
    Dim RV As String = ""
    Try
      If _dtvView Is Nothing Then LoadData(typConnection)
      If _dtvView Is Nothing Then Return ""
      ' Filtering on FlagField1 means a type of 2 selects rows whose FlagField1 is 2, and the
      ' first such row supplies the field.
      _dtvView.RowFilter = "FlagField1 = " & CInt(eType)
      If _dtvView.Count > 0 Then RV = CStr(_dtvView(0)(eField.ToString))
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return RV
  End Function

  Public Shared Function GetEnumValue(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As TelephoneType
    ' Telephone is returned whenever the view cannot load, the ID is not found, or the lookup
    ' throws.
    Dim RV As TelephoneType = TelephoneType.Telephone ' most common result
    Try
      If _dtvView Is Nothing Then LoadData(typConnection)
      If _dtvView Is Nothing Then Return RV
      _dtvView.RowFilter = "ID = " & lID
      If _dtvView.Count > 0 Then RV = CType(_dtvView(0)("FlagField1"), TelephoneType)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return RV
  End Function
End Class
