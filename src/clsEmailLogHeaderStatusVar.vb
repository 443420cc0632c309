''' <summary>
''' Matches the parameter row by NumField1 equal to the enum value and returns that row's field
''' eField as a string.
''' </summary>
Public Class clsEmailLogHeaderStatusVar
  Public Shared Function GetValue(ByVal eStatus As EnumEmailLogStatus,
                                  ByVal typConnection As clsConnectionVars,
                                  Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.NumField1) As String

    Return clsParamVar.GetValue(typConnection, "EMAILLOG_STATUS", "NumField1 = " & Val(eStatus), eField)
  End Function
End Class

Public Class clsEmailLogLineStatusVar
  Public Shared Function GetValue(ByVal eStatus As EnumEmailLogDetailStatus,
                                  ByVal typConnection As clsConnectionVars,
                                  Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String

    ' Callers assign this string to the lines' status IDs, which their readers match with the row's ID.
    Return clsParamVar.GetValue(typConnection, "EMAILLOGDETAIL_STATUS", "NumField1 = " & Val(eStatus), eField)
  End Function
End Class
