' Builds, without running it, an UPDATE that sets every SubcontractorPaymentHeader row for one
' invoice to the Cancelled status, using the status row's ID looked up through
' clsSubcontractorPaymentStatusVar.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

'-------------------------------------------------------------------------------------------------------------------------------------------------------------
Public Class clsSubcontractorPaymentFunction

    Public Shared Function GetSQL_CancelSubcontractorPaymentByInvoiceID(ByVal lInvoiceID As Long, _
                                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lStatus As Long

            ' GetValue returns text and Val turns it into a number. An empty result (no unique
            ' status row) becomes 0, so the UPDATE then sets StatusID to 0.
            lStatus = Val(clsSubcontractorPaymentStatusVar.GetValue(eSubcontractorPaymentStatus.Cancelled, ManageParameters.ReturnTypes.ID, typConnection))

            sSQL += " UPDATE [SubcontractorPaymentHeader] "
            sSQL += " SET [StatusID] = " & lStatus
            sSQL += " WHERE [InvoiceID] = " & lInvoiceID

        Catch ex As Exception
            ' On failure the returned text is a LogCriticalError call naming this method.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    '----------------------------------------------------------------------------------------------------------------------------------------------------------

End Class
