''' <summary>
''' Maps eInvoiceRunType values to and from the IDs of the "INVOICE_RUN_TYPE" parameter rows, which
''' are held in one shared DataView loaded on first use by either lookup. Each lookup sets the
''' view's RowFilter before reading it, so the filter left behind is the one from the last call.
''' </summary>
Public Class clsInvoiceRunTypeVar

    Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("INVOICE_RUN_TYPE", True, False)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Public Shared Function GetValue(ByVal eStatus As eInvoiceRunType, ByVal typConnection As clsConnectionVars) As Long

        Dim l As Long

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)

            ' If loading failed the view is still Nothing; 0 is returned, and the next call tries
            ' to load again.
            If _dtvView Is Nothing Then Return 0

            ' For an enum value of 2 the filter is "NumField1 = 2" and the first matching row's ID
            ' is returned; with no match, l stays 0.
            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                l = _dtvView(0)("ID")
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return l

    End Function


    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eInvoiceRunType

        Dim e As eInvoiceRunType

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)

            If _dtvView Is Nothing Then Return eInvoiceRunType.All_Invoices

            ' The reverse lookup: with no matching ID, e keeps the enum's zero value.
            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then
                e = _dtvView(0)("NumField1")
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString, ex, MsgBoxStyle.Critical)
        End Try
        Return e

    End Function

    Public Sub New()
        ' This class is a module type of thing, joust there to provide functions
        ' Do not want any instances of it
    End Sub

End Class
