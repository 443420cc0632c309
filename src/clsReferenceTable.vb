' Wraps one REFERENCE_TABLE parameter row, loaded by ID in the constructor, as an iGetDetails
' source. GetDetails passes that row's configuration fields to the shared
' clsCommonFunctions.GetDetail lookup.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports AdvancedTextBox
Imports ManageParameters
Imports DBConnector


Public Class clsReferenceTable
   Implements iGetDetails

   ''' <summary>
   ''' Set once by the constructor; GetDetails reads it on every call.
   ''' </summary>
   Private _typReferenceTable As cls_Param

   Public Sub New(ByVal lReferenceTableID As Long, ByVal typConnection As clsConnectionVars)
      _typReferenceTable = clsParamVar.GetClass(typConnection, "REFERENCE_TABLE", lReferenceTableID, False)
   End Sub

#Region "iGetDetails"
   Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
      ' The row's Description, TextField3, TextField4, TextField2 and the FlagField1 = 1 test are
      ' passed straight on as lookup settings.
      Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, _typReferenceTable.Description, _typReferenceTable.TextField3, _typReferenceTable.TextField4, _typReferenceTable.FlagField1 = 1, _typReferenceTable.TextField2, chlHandler, "")
   End Function
#End Region

End Class
