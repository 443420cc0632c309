' Looks up one field of a vehicle status parameter row. On first use it loads the VEHICLE_STATUS
' parameter view into a shared DataView, then filters that view by the status's numeric value on
' each call.
Imports ICS_Enums
Imports CentralHandlerLibrary
Imports ICS_Security
Imports ManageParameters
Imports DBConnector

Public Class clsVehicleStatusVar
  Private Shared _dtvView As DataView

  Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
    Try
      'FETCH PARAMETER VALUES FROM DATABASE
      _dtvView = typConnection.prmParameters.GetParamDataView("VEHICLE_STATUS", False, False)

    Catch expError As Exception
      'SOME ERROR OCCURED
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, expError, vbCritical)

    End Try

  End Sub

  Public Shared Function GetValue(ByVal eStatus As eFleetStatus, ByVal typConnection As clsConnectionVars, _
                                  Optional ByVal eField As ManageParameters.ReturnTypes = ReturnTypes.ID) As String


    GetValue = ""

    Try
      If _dtvView Is Nothing Then
        LoadData(typConnection)
      End If

      ' If loading failed and left the view Nothing, the function returns the empty string.
      If _dtvView Is Nothing Then
        Exit Function
      End If

      ' Each call overwrites the shared view's RowFilter; for example, status 3 gives the filter
      ' NumField1 = 3.
      _dtvView.RowFilter = "NumField1 = " & eStatus
      If _dtvView.Count > 0 Then
        ' Only the first matching row is read, and the column is named by the enum's text, which
        ' is ID by default.
        GetValue = _dtvView(0).Item(eField.ToString)
      End If


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbCritical)
    End Try

  End Function

End Class
