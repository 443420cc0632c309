Imports DBConnector.DBCommonFunctions

''' <summary>
''' Keeps no cache of its own. Both lookups go through clsParamVar on the EXPORT_MAILING_TYPE list.
''' </summary>
Public Class clsEmailAndExportTypeVar
  Implements IDisposable

  Private disposedValue As Boolean = False        ' To detect redundant calls

  Public Shared Function GetValue(ByVal eType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
    ' The type is matched against NumField1. Any field of the first matching row can be returned.
    Return clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", "NumField1 = " & CInt(eType), eField)
  End Function


  Public Shared Function GetEnumValue(ByVal lTypeID As Long, ByVal typConnection As clsConnectionVars) As EnumEmailAndExportType
    ' Maps a stored record ID back to the enum by reading that row's NumField1.
    Return CType(clsParamVar.GetEnum(typConnection, "EXPORT_MAILING_TYPE", lTypeID, ManageParameters.ReturnTypes.NumField1, False), EnumEmailAndExportType)
  End Function

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
