''' <summary>
''' Reads field eField of the EMAILLOG_RUN_TYPE parameter row whose NumField1 equals the enum value.
''' </summary>
Public Class clsEmailLogRunTypeVar
  ''' <summary>
  ''' With the default eField, the result is the matching row's NumField1 as text. Pass another
  ''' ReturnTypes member to read a different column.
  ''' </summary>
  Public Shared Function GetValue(ByVal eType As EnumEmailLogRunType,
                                  ByVal typConnection As clsConnectionVars,
                                  Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.NumField1) As String

    Return clsParamVar.GetValue(typConnection, "EMAILLOG_RUN_TYPE", "NumField1 = " & Val(eType), eField)
  End Function
End Class


''' <summary>
''' Lines point to this through HeaderID. The statement flow reads its EmailMessage to replace the
''' template body.
''' </summary>
Public Class cls_EmailLogHeader
  Public ID As Long
  Public RunningNo As String = ""
  Public RunningTypeID As Long
  Public StatusID As Long
  Public LastUpdated As DateTime
  Public LastUserID As Long
  Public CreateByID As Long
  Public CreateDate As DateTime
  Public Note As String = ""
  Public EmailMessage As String = ""
  Public EmailAndExportType As Integer
End Class
