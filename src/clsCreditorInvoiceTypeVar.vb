' Looks up fields of credit-invoice type parameters from a shared DataView that is loaded once
' from the CREDITOR_INVOICE_TYPE parameter list. Both the constructor and GetValue call LoadData,
' which reads the data only while the shared view is still Nothing; nothing here reloads it
' afterwards. GetValue filters that shared view by the type's numeric value and returns the
' requested column as text.
Option Strict On
Option Explicit On

Public Class clsCreditorInvoiceTypeVar

  '=============================================
  'STATIC DATAVIEW
  Private Shared dtvDataview As DataView = Nothing
  '=============================================

  Public Sub New(ByVal typConnection As clsConnectionVars)
    ' An instance holds no state; creating one only makes sure the shared list is loaded.
    Try
      LoadData(typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try

  End Sub

  ''' <summary>
  ''' Returns at once when the data is already cached. If GetParamDataView throws, the error is
  ''' reported and the view stays Nothing, so the next call tries again.
  ''' </summary>
  Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
    Try
      If dtvDataview IsNot Nothing Then
        'Data is already loaded
        Exit Sub
      End If

      dtvDataview = typConnection.prmParameters.GetParamDataView("CREDITOR_INVOICE_TYPE", True, False)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
  End Sub

  'GetValue
  Public Shared Function GetValue(ByVal eStatus As e_Creditor_Invoice_Type, _
                         ByVal eReturnField As ManageParameters.ReturnTypes, _
                         ByVal typConnection As clsConnectionVars) As String

    ' The empty string is returned when no single row matches, or on any error.
    GetValue = ""

    Try

      ' If loading fails again, dtvDataview is still Nothing; the With block then throws, and the
      ' catch reports it and returns the empty string.
      If IsNothing(dtvDataview) Then
        LoadData(typConnection)
      End If

      With dtvDataview
        ' The filter stays set on the shared view after the call returns. For example, a type
        ' whose enum value is 2 gives the filter "[Numfield1] = 2".
        .RowFilter = " [Numfield1] = " & Val(eStatus)
        ' Exactly one matching row is required; no match or a duplicate value leaves the empty
        ' string. A DBNull column is returned as the empty string by ToString.
        If .Count = 1 Then
          Select Case eReturnField
            Case ManageParameters.ReturnTypes.Description : GetValue = .Item(0).Item("Description").ToString
            Case ManageParameters.ReturnTypes.ID : GetValue = .Item(0).Item("ID").ToString
            Case ManageParameters.ReturnTypes.NumField1 : GetValue = .Item(0).Item("NumField1").ToString
            Case ManageParameters.ReturnTypes.NumField2 : GetValue = .Item(0).Item("NumField2").ToString
            Case ManageParameters.ReturnTypes.NumField3 : GetValue = .Item(0).Item("NumField3").ToString
            Case ManageParameters.ReturnTypes.NumField4 : GetValue = .Item(0).Item("NumField4").ToString
            Case ManageParameters.ReturnTypes.NumField5 : GetValue = .Item(0).Item("NumField5").ToString
            Case ManageParameters.ReturnTypes.FlagField1 : GetValue = .Item(0).Item("FlagField1").ToString
            Case ManageParameters.ReturnTypes.FlagField2 : GetValue = .Item(0).Item("FlagField2").ToString
            Case ManageParameters.ReturnTypes.FlagField3 : GetValue = .Item(0).Item("FlagField3").ToString
            Case ManageParameters.ReturnTypes.FlagField4 : GetValue = .Item(0).Item("FlagField4").ToString
            Case ManageParameters.ReturnTypes.FlagField5 : GetValue = .Item(0).Item("FlagField5").ToString
            Case ManageParameters.ReturnTypes.TextField1 : GetValue = .Item(0).Item("TextField1").ToString
            Case ManageParameters.ReturnTypes.TextField2 : GetValue = .Item(0).Item("TextField2").ToString
            Case ManageParameters.ReturnTypes.TextField3 : GetValue = .Item(0).Item("TextField3").ToString
            Case ManageParameters.ReturnTypes.TextField4 : GetValue = .Item(0).Item("TextField4").ToString
            Case ManageParameters.ReturnTypes.TextField5 : GetValue = .Item(0).Item("TextField5").ToString
          End Select
        End If
      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try

  End Function

End Class
