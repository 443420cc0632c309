' Builds the SQL text that sets one manifest's financial status, after resolving the subcontractor
' payment status enum to its database ID. The caller runs the returned text. An empty string comes
' back when that lookup fails or an exception is raised.
Imports DBConnector
Imports ICS_Enums.ICSEnums
Imports ManageParameters

Public Class clsManifestInvoicingFunction
    Public Shared Function GetSQL_UpdateManifestFinancialStatus(lManifestID As Long, eStatus As eSubcontractorPaymentStatus, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lFinancialStatusID As Long = CLng(clsSubcontractorPaymentStatusVar.GetValue(eStatus,
                                                                                       ReturnTypes.ID,
                                                                                       typConnection))
            ' An ID below 1 means the lookup found no status. The message is given the enum's
            ' integer value as text, and the caller gets an empty string.
            If lFinancialStatusID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("SubcontractorPaymentInvoicing_8",
                                                       MsgBoxStyle.Exclamation,
                                                       {CStr(CInt(eStatus))})
                Return ""
            End If

            ' Both values are Long, so they join as plain digits. For example, manifest 42 with
            ' status ID 3 gives "SET [FinancialStatusID] = 3 WHERE [ID] = 42".
            sSQL = " UPDATE [TMS_Manifest]" &
                   " SET [FinancialStatusID] = " & lFinancialStatusID &
                   " WHERE [ID] = " & lManifestID
        Catch ex As Exception
            ' sSQL is only assigned after the lookup and check succeed, so after an exception it
            ' is still empty.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
End Class
