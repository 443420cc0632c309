' Keeps a shared, lazily loaded view of the TRIP_PLAN_STATUS parameter rows and maps between
' eTripPlanStatus values, stored in NumField1, and status row IDs. Both lookups load the view on
' first use and then set RowFilter on the shared view, so each call leaves its filter in place for
' the next one.
Imports ICS_Security
Imports CentralHandlerLibrary

Public Class clsTripPlanStatusVar
    ''' <summary>
    ''' Shared by all callers and never reloaded once set. If loading fails it stays Nothing, so
    ''' each later call tries again.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("TRIP_PLAN_STATUS", True)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eStatus As eTripPlanStatus, _
                                    ByVal typConnection As clsConnectionVars, _
                                    Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
        Dim strValue As String = ""

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                GetValue = ""
                Exit Function
            Else
                ' The eField enum name is used as the column name; for example, the default reads
                ' the Description column of the first matching row.
                _dtvView.RowFilter = "NumField1 = " & eStatus
                If _dtvView.Count > 0 Then
                    strValue = _dtvView(0)(eField.ToString)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        GetValue = strValue
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, _
                                        ByVal typConnection As clsConnectionVars) As eTripPlanStatus
        ' Proposed is the result when the view cannot be loaded or no row has the given ID.
        Dim eReturn As eTripPlanStatus = eTripPlanStatus.Proposed

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                GetEnumValue = eTripPlanStatus.Proposed
                Exit Function
            Else
                _dtvView.RowFilter = "ID = " & lStatusID
                If _dtvView.Count > 0 Then
                    ' The NumField1 value of the matching row is converted to the enum.
                    eReturn = _dtvView(0)("NumField1")
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        GetEnumValue = eReturn
    End Function
End Class
