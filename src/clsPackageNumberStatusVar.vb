' Looks up rows of the PACKAGE_NUMBER_STATUS parameter table, converting between a package number
' status and the row's text fields or row ID. The table is loaded once into a shared DataView on
' first use. Each lookup then narrows that view with its own RowFilter. On any error the handler
' is called and a default is returned.
Imports ManageParameters

Public Class clsPackageNumberStatusVar
    ''' <summary>
    ''' Shared by every caller, and each lookup replaces the RowFilter left by the previous one.
    ''' </summary>
    Private Shared _dtvView As DataView
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' If this throws, the view stays Nothing, so the next lookup tries the load again.
            _dtvView = typConnection.prmParameters.GetParamDataView("PACKAGE_NUMBER_STATUS", True, False)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' The name of the eField member is used as the column name. Returns "" when the view cannot be
    ''' loaded, no row matches, or an error occurs.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As ePackageNumberStatus, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.TextField1) As String
        Dim sReturn As String = ""
        Try
            If _dtvView Is Nothing Then
                Call LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then Return ""

            ' For example, a status whose value is 2 gives "NumField1 = 2", and the first matching
            ' row supplies the text.
            _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
            If _dtvView.Count > 0 Then sReturn = CStr(_dtvView(0)(eField.ToString))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' The reverse lookup matches on the row ID and reads NumField1 back as the status, defaulting
    ''' to Available.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As ePackageNumberStatus
        Dim enReturn As ePackageNumberStatus = ePackageNumberStatus.Available
        Try
            If _dtvView Is Nothing Then
                Call LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then Return enReturn

            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then enReturn = CType(_dtvView(0)("NumField1"), ePackageNumberStatus)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return enReturn
    End Function
End Class
