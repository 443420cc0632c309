Imports DBConnector
Imports ICS_Enums
Imports ManageParameters
Imports SystemPublicInterface


Public Class clsEmailLogDetailRunTypeVar
	Public Shared Function GetValue(ByVal eType As EnumEmailLogDetailRunType, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.NumField1) As String
		' Matches the row whose NumField1 equals the enum's numeric value and returns its field eField.
		Return clsParamVar.GetValue(typConnection, "EMAILLOGDETAIL_RUN_TYPE", "NumField1 = " & Val(eType), eField)
	End Function
	Public Shared Function GetEnum(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As EnumEmailLogDetailRunType
		' lID is matched against the row ID; the enum value is its NumField1.
		Return clsParamVar.GetEnum(typConnection, "EMAILLOGDETAIL_RUN_TYPE", lID, ManageParameters.ReturnTypes.NumField1, False)
	End Function

End Class
