' Translates between eInvoiceMethod values and rows of the INVOICE_METHOD parameter list. That
' list is loaded on first use into one shared DataView, which both lookups reuse. Each lookup sets
' RowFilter on the shared view before reading it, so the filter left by one call is replaced by
' the next.
Imports CentralHandlerLibrary
Imports System.Data
Imports ManageParameters

Public Class clsInvoiceMethodVar

    ''' <summary>
    ''' Shared by all callers and left as Nothing until LoadData succeeds, so a failed load is tried
    ''' again on the next call.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("INVOICE_METHOD", True, False)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Matches NumField1 against the enum's integer value and returns the column named by eField's
    ''' enum name, e.g. ReturnTypes.Description reads the Description column; no match returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As eInvoiceMethod, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String

        Dim sResult As String = ""

        Try

            If _dtvView Is Nothing Then
                Call LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return ""
            End If

            _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)

            If _dtvView.Count > 0 Then
                sResult = _dtvView.Item(0).Item(eField.ToString)
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Reverse lookup by parameter row ID that converts NumField1 back to eInvoiceMethod; an
    ''' unknown ID or a failed load yields Print.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eInvoiceMethod

        Dim eResult As eInvoiceMethod = eInvoiceMethod.Print

        Try

            If _dtvView Is Nothing Then
                Call LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return eInvoiceMethod.Print
            End If

            _dtvView.RowFilter = "ID = " & CLng(lStatusID)

            If _dtvView.Count > 0 Then
                eResult = _dtvView.Item(0).Item("NumField1")
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eResult

    End Function

End Class
