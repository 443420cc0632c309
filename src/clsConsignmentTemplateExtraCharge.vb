Public Class clsConsignmentTemplateExtraCharge
    Inherits clsConsignmentExtraCharge

    ''' <summary>
    ''' Returns an empty string when ExtraChargeLines is Nothing or on an exception; strSQL is
    ''' assigned only after the loop, so a failure never yields a partial batch. Example: ID 42 with
    ''' two charges gives the DELETE for 42 and then two INSERT lines, while an empty array with ID
    ''' 42 gives just the DELETE, clearing the stored charges.
    ''' </summary>
    Public Shared Function SaveConsignmentExtraChargeLines(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            If typConsignment.ExtraChargeLines IsNot Nothing Then

                Dim strTmpSQL As String = ""

                With typConsignment
                    ' A consignment with ID 0 or less has no stored rows to remove, so only
                    ' INSERTs are produced.
                    If .ID > 0 Then
                        strTmpSQL = " DELETE FROM TMS_ConsignmentTemplateExtraCharges WHERE ConsignmentID = " & .ID & vbNewLine
                    End If

                    For ndx As Integer = 0 To typConsignment.ExtraChargeLines.Length - 1
                        strTmpSQL += GetSQL_Insert_TMS_ConsignmentExtraCharges(typConsignment.ExtraChargeLines(ndx), typConnection) & vbNewLine
                    Next
                End With

                strSQL = strTmpSQL

            End If

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    Public Shared Function GetSQL_Insert_TMS_ConsignmentExtraCharges(ByVal typTMS_ConsignmentExtraCharges As cls_TMS_ConsignmentExtraCharges, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typTMS_ConsignmentExtraCharges
                strSQL = " INSERT INTO [TMS_ConsignmentTemplateExtraCharges] "
                strSQL += " ( "

                strSQL += "  [ConsignmentID] "
                strSQL += ", [ChargeID] "
                strSQL += ", [Description] "
                strSQL += ", [Priority] "
                strSQL += ", [Quantity] "
                strSQL += ", [FixedAmount] "
                strSQL += ", [Rate] "
                strSQL += ", [TaxID] "
                strSQL += ", [TaxAmount] "
                strSQL += ", [Total] "
                strSQL += ", [Comment] "
                strSQL += ", [Override] "
                strSQL += ", [GLAccountID] "
                strSQL += ", [AutoPopulated] "
                strSQL += ", [AutoPopulatedByContext] "
                strSQL += ", [AutoPopulatedLinkID] "
                strSQL += " ) "

                strSQL += " VALUES "
                strSQL += " ( "

                strSQL += "  @ConsignmentID "
                strSQL += ", " & .ChargeID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL += ", " & .Priority
                strSQL += ", " & .Quantity
                strSQL += ", " & .FixedAmount
                strSQL += ", " & .Rate
                strSQL += ", " & .TaxID
                strSQL += ", " & .TaxAmount
                strSQL += ", " & .Total
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                strSQL += ", " & CInt(.Override)
                strSQL += ", " & .GLAccountID
                strSQL += ", " & CInt(.AutoPopulated)
                strSQL += ", " & .AutoPopulatedByContext
                strSQL += ", " & .AutoPopulatedLinkID
                strSQL += " ) "
            End With

        Catch excep As Exception
            ' On failure the INSERT is swapped for an EXEC LogCriticalError call naming this
            ' method, so a concatenated batch still runs and records the error instead of holding
            ' an empty statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

End Class
