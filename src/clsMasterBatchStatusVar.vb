''' <summary>
''' Translates master batch statuses between enum values and rows of the MASTER_BATCH_STATUS
''' parameter data. The DataView is loaded lazily by whichever public method runs first and is then
''' shared by all callers. Each lookup rewrites its RowFilter, so the filter left in place after a
''' call is the one from the most recent lookup.
''' </summary>
Public Class clsMasterBatchStatusVar
    Private Shared _dtvView As DataView
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("MASTER_BATCH_STATUS")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function GetValue(ByVal eStatus As eMasterBatchStatus, _
                        ByVal typConnection As clsConnectionVars, _
                        Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
        Dim sValue As String = ""

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)

            ' If loading failed, the view stays Nothing and the next call tries to load it again.
            If _dtvView Is Nothing Then Return ""

            ' Matches on the enum's numeric value, so a status of 3 gives the filter NumField1 =
            ' 3. The column returned is the one named by eField.
            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                sValue = _dtvView(0)(eField.ToString)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sValue
    End Function
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eMasterBatchStatus


        Try
            If _dtvView Is Nothing Then LoadData(typConnection)

            If _dtvView Is Nothing Then Return eMasterBatchStatus.Scheduled

            _dtvView.RowFilter = "ID = " & lStatusID
            ' If no row has this ID, or an error occurs, the function ends without a Return and
            ' yields the enum's zero value.
            If _dtvView.Count > 0 Then
                Return CInt(_dtvView(0)("NumField1"))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
