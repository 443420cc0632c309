''' <summary>
''' Translates between ePurchaseCreditFinStatus values and the rows of the
''' PURCHASE_CREDIT_FIN_STATUS parameter list, where the enum value is stored in NumField1. All
''' three public methods share one cached DataView, loaded on first use and retried while loading
''' fails. Each call sets a new RowFilter before reading, so a filter left by one call never affects
''' the next.
''' </summary>
Public Class clsPurchaseCreditFinStatusVar
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

        Try

            _dtvView = typConnection.prmParameters.GetParamDataView("PURCHASE_CREDIT_FIN_STATUS", True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function GetValue(ByVal eStatus As ePurchaseCreditFinStatus, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
        Dim strResult As String = ""

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return ""
            End If

            ' An enum concatenates as its number, so a status of 2 filters on NumField1 = 2.
            ' eField.ToString gives the column name; an unmatched status returns "".
            _dtvView.RowFilter = "NumField1 = " & eStatus

            If _dtvView.Count > 0 Then
                strResult = CStr(_dtvView.Item(0).Item(eField.ToString))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strResult
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As ePurchaseCreditFinStatus
        Dim eResult As ePurchaseOrderFinStatus

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return ePurchaseCreditFinStatus.Entered
            End If

            ' When no row has this ID the result is the enum's zero value.
            _dtvView.RowFilter = "ID = " & lStatusID

            If _dtvView.Count > 0 Then
                eResult = CInt(_dtvView.Item(0).Item("NumField1"))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eResult
    End Function

    Public Shared Function GetStatusID(ByVal eStatus As ePurchaseCreditFinStatus, ByVal typConnection As clsConnectionVars) As Long
        Dim lResult As Long

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return 0
            End If

            ' Inverse of GetEnumValue: returns the row ID for a status, or 0 when nothing matches.
            _dtvView.RowFilter = "NumField1 = " & eStatus

            If _dtvView.Count > 0 Then
                lResult = CLng(_dtvView.Item(0).Item("ID"))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lResult
    End Function

End Class
