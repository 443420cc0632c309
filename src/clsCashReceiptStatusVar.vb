' Looks up cash receipt status parameter rows through one shared DataView that is filled on first
' use. GetValue maps a status enum to one column of its row, and GetEnumValue maps a row ID back
' to the enum. Both set the shared view's RowFilter, so each call replaces the filter left by the
' previous one.
Imports System.Reflection
Imports ManageParameters

Public Class clsCashReceiptStatusVar
    ''' <summary>
    ''' Shared by every caller. It stays Nothing until LoadData succeeds, so a failed load is
    ''' retried on the next lookup.
    ''' </summary>
    Private Shared _dtvView As DataView

    Public Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try

            _dtvView = typConnection.prmParameters.GetParamDataView("CASH_RECEIPT_STATUS", True, False)

        Catch ex As Exception
            ' The error is reported, and _dtvView keeps its previous value.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eStatus As e_CashReceiptStatus, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Code) As String
        Dim strResult As String = ""
        Try

            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            ' The load failed, so an empty string is returned instead of throwing.
            If _dtvView Is Nothing Then Return ""

            ' The enum's numeric value is matched against NumField1, so a status with value 2
            ' gives the filter "NumField1 = 2".
            _dtvView.RowFilter = "NumField1 = " & eStatus

            If _dtvView.Count > 0 Then
                ' The column is named by the ReturnTypes member, so the default Code reads the
                ' "Code" column. A failed cast is caught and "" is returned.
                strResult = CType(_dtvView(0)(eField.ToString), String)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strResult
    End Function
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As e_CashReceiptStatus
        Dim eResult As e_CashReceiptStatus

        Try

            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then Return e_CashReceiptStatus.Entered

            _dtvView.RowFilter = "ID = " & lStatusID

            If _dtvView.Count > 0 Then
                eResult = CType(_dtvView(0)("NumField1"), e_CashReceiptStatus)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' If no row matches or an error is caught, this is the enum's zero value.
        Return eResult
    End Function

End Class
