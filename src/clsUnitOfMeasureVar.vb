Imports ManageParameters
''' <summary>
''' Reads single fields of UNIT_OF_MEASURE parameters from one shared DataView, loaded on first use
''' and never reloaded.
''' </summary>
Public Class clsUnitOfMeasureVar

    Private Shared _dtvView As DataView

    ''' <summary>
    ''' Load the data view
    ''' </summary>
    ''' <param name="typConnection"></param>
    Private Shared Sub LoadData(typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("UNIT_OF_MEASURE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Execute the search
    ''' </summary>
    ''' <param name="lParamID">Param ID of the element to be search</param>
    ''' <param name="eField">Field to obtain the value from</param>
    ''' <returns>Returns the value of the field, or an empty string when it is not found</returns>
    Public Shared Function GetValue(lParamID As Long, typConnection As clsConnectionVars, Optional eField As ReturnTypes = ReturnTypes.ID) As String

        GetValue = ""
        Try
            ' If loading fails the view stays Nothing, an empty string is returned and the next
            ' call tries again.
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            ' The filter stays on the shared view after the call.
            _dtvView.RowFilter = "ID = " & lParamID
            If _dtvView.Count > 0 Then
                ' The enum member's name is used as the column name, so each ReturnTypes member
                ' must match a column.
                GetValue = CStr(_dtvView.Item(0).Item(eField.ToString))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function
End Class
