''' <summary>
''' Translates container tracking statuses between eTMSContainerStatus values and rows of the
''' CONTAINER_TRACKING_STATUS parameter list. The rows are held in one shared DataView that the
''' first lookup loads. Both lookups set RowFilter on that view and read it straight after, so each
''' result depends on the filter the same call just applied.
''' </summary>
Public Class clsTMSContainerStatusVar

    ''' <summary>
    ''' Shared across all callers and connections; it stays Nothing if loading fails, so the next
    ''' lookup tries to load it again.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("CONTAINER_TRACKING_STATUS", True, False)
        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function GetValue(ByVal eStatus As eTMSContainerStatus, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
        Dim strName As String = ""

        Try

            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then Return ""

            ' The enum is concatenated as its numeric value, so status 3 filters on NumField1 = 3.
            ' eField's name picks the column returned, Description by default, and no match
            ' returns "".
            _dtvView.RowFilter = "NumField1 = " & eStatus

            If _dtvView.Count > 0 Then
                strName = CStr(_dtvView(0)(eField.ToString))
            End If

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return strName

    End Function


    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eTMSContainerStatus
        ' Proposed is returned when the view cannot load or no row has the given ID.
        Dim eStatus As eTMSContainerStatus = eTMSContainerStatus.Proposed

        Try

            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then Return eTMSContainerStatus.Proposed

            _dtvView.RowFilter = "ID = " & lStatusID

            If _dtvView.Count > 0 Then
                eStatus = CType(CInt(_dtvView(0)("NumField1")), eTMSContainerStatus)
            End If

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return eStatus

    End Function

End Class
