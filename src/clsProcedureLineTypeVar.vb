''' <summary>
''' Maps procedure line types between the eProcedureLineType enum and the PROCEDURE_LINE_TYPE
''' parameter rows, where NumField1 holds the enum value and ID holds the row ID that a line's
''' LineTypeID stores. The parameter view is loaded on first use and kept in a shared field, with
''' the load retried while the field stays Nothing. Both lookups narrow that single view by setting
''' its RowFilter, so each call replaces the filter left by the one before.
''' </summary>
Public Class clsProcedureLineTypeVar

    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("PROCEDURE_LINE_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the eField column (the ID by default, which a line's LineTypeID holds) of the row whose NumField1 equals eStatus.
    ''' Returns "" when no data loads or no row matches.
    ''' </summary>
    Public Shared Function GetValue(eStatus As eProcedureLineType,
                                    typConnection As clsConnectionVars,
                                    Optional eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
        Dim sReturn As String = ""
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                GetValue = ""
                GoTo errexit
            Else
                ' The enum is concatenated as its numeric value, so a member with value 2 gives
                ' the filter "NumField1 = 2".
                _dtvView.RowFilter = "NumField1 = " & eStatus
                If _dtvView.Count > 0 Then
                    sReturn = _dtvView.Item(0).Item(eField.ToString)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
errexit:
    End Function

    ''' <summary>
    ''' Looks up the enum value from a row ID. With no data loaded it returns FreeComment. With data
    ''' but no matching row nothing is assigned, so the enum's zero value comes back.
    ''' </summary>
    Public Shared Function GetEnumValue(lStatusID As Long, typConnection As clsConnectionVars) As eProcedureLineType
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                GetEnumValue = eProcedureLineType.FreeComment
                GoTo errexit
            Else
                _dtvView.RowFilter = "ID = " & lStatusID
                If _dtvView.Count > 0 Then
                    GetEnumValue = _dtvView.Item(0).Item("NumField1")
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
errexit:
    End Function
End Class
