' Builds T-SQL text, without running it, that sets the financial status and invoice link on
' customer order, stock order, service charge and service credit rows. Each builder finds its rows
' by joining a source row whose NumField1 holds the target row's ID and whose type column holds 1
' to 4 for those four tables. The type column is NumField4 on pre-invoice and invoice headers and
' NumField7 on invoice lines. GetSQL_RollbackWMSConsolidated and GetSQL_RollbackWMSDetail call
' clsWMS_Variables.Initialise, then join the per-table scripts with newlines into one batch for
' the caller to execute. When a builder throws, it reports through the connection's error handler
' and returns an EXEC LogCriticalError statement naming itself in place of its script.
Imports LANTAVIA_Enums.General

Partial Public Class clsInvoice

#Region "Invoice From Consolidated Pre Invoice"

    ''' <summary>
    ''' Builds an UPDATE that stamps the customer order named by a pre-invoice header with a
    ''' financial status and an invoice ID. For lPreInvID = 57, eStatus = Invoiced and lInvoiceID =
    ''' 900, the order whose ID sits in NumField1 of pre-invoice header 57 gets the Invoiced status
    ''' ID and InvoiceID 900. This happens only if that header's NumField4 is 1. If no header
    ''' matches, the statement affects zero rows and raises no error.
    ''' </summary>
    Private Shared Function GetSQL_UpdateCustOrdStatusDetail(ByVal lPreInvID As Long, _
                                                             ByVal eStatus As eCustOrdFinancialStatus, _
                                                             ByVal lInvoiceID As Long, _
                                                             ByVal typConnection As clsConnectionVars) As String

        ' Starts empty so the += steps below build the statement piece by piece; on failure the
        ' whole value is replaced, never appended to.
        Dim strReturnCode As String = ""
        ' Holds 0 unless the Select Case below sets it, so any status other than the two handled
        ' writes FinancialStatusID = 0.
        Dim lStatusID As Long

        Try
            ' The status IDs come from shared fields on clsWMS_Variables. This method does not
            ' call Initialise itself, so whatever that call sets up must already have been done by
            ' the caller.
            Select Case eStatus
                Case eCustOrdFinancialStatus.ReadyToInvoice
                    lStatusID = clsWMS_Variables._lCustOrdFinStatusID_ReadyForInvoice
                Case eCustOrdFinancialStatus.Invoiced
                    lStatusID = clsWMS_Variables._lCustOrdFinStatusID_Invoiced
            End Select

            ' UPDATE ... FROM with a derived table restricts the update to rows matched by the
            ' inner join, so only the order referenced by the header is touched.
            strReturnCode += " UPDATE [CustomerOrder] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [FinancialStatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [CustomerOrder].[InvoiceID] = " & lInvoiceID & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_PreInvoiceHeader] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [ID] = " & lPreInvID & vbNewLine
            ' No vbNewLine follows this piece, so it shares a line with the closing parenthesis.
            ' The leading space on the next piece keeps the tokens apart, giving "AND NumField4 =
            ' 1 ) AS [PreInv]".
            strReturnCode += " AND NumField4 = " & 1
            strReturnCode += " ) AS [PreInv] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [CustomerOrder] " & vbNewLine
            ' NumField1 of the pre-invoice header carries the CustomerOrder ID; this join is what
            ' ties the header to the order being updated.
            strReturnCode += " ON [PreInv].NumField1 = CustomerOrder.[ID] " & vbNewLine

        Catch ex As Exception
            ' Replaces any partly built SQL with a call to LogCriticalError carrying this method's
            ' name, so a caller that runs the returned text logs the failure instead of running
            ' half a statement.
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            ' Also reports the exception to the connection's handler with a critical style; the
            ' function still returns normally afterwards.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Same pattern as the customer order builder, aimed at StockOrder. It uses the receipt status
    ''' IDs and type code 2 in the pre-invoice header's NumField4. For lPreInvID = 12 and eStatus =
    ''' ReadyToInvoice, the stock order whose ID is NumField1 of header 12 gets the receipt
    ''' ready-for-invoice status and the given InvoiceID.
    ''' </summary>
    Private Shared Function GetSQL_UpdateReceiptStatusDetail(ByVal lPreInvID As Long, _
                                                             ByVal eStatus As eCustOrdFinancialStatus, _
                                                             ByVal lInvoiceID As Long, _
                                                             ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""
        Dim lStatusID As Long

        Try
            ' Only the two listed statuses map to an ID; any other value leaves lStatusID at 0 and
            ' that 0 is written to FinancialStatusID.
            Select Case eStatus
                Case eCustOrdFinancialStatus.ReadyToInvoice
                    lStatusID = clsWMS_Variables._lReceiptFinStatusID_ReadyForInvoice
                Case eCustOrdFinancialStatus.Invoiced
                    lStatusID = clsWMS_Variables._lReceiptFinStatusID_Invoiced
            End Select

            strReturnCode += " UPDATE [StockOrder] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [FinancialStatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [StockOrder].[InvoiceID] = " & lInvoiceID & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_PreInvoiceHeader] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [ID] = " & lPreInvID & vbNewLine
            ' Type code 2 selects pre-invoice headers that point at stock orders; a header with
            ' any other code yields no joined row and nothing is updated.
            strReturnCode += " AND NumField4 = " & 2
            strReturnCode += " ) AS [PreInv] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [StockOrder] " & vbNewLine
            strReturnCode += " ON [PreInv].NumField1 = StockOrder.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Builds the UPDATE for WMS_ServiceCharge from a pre-invoice header with NumField4 = 3. It
    ''' writes the service charge status IDs into StatusID, not FinancialStatusID, and sets
    ''' InvoiceID to lInvoiceID.
    ''' </summary>
    Private Shared Function GetSQL_UpdateServChargeStatusDetail(ByVal lPreInvID As Long, _
                                                                ByVal eStatus As eCustOrdFinancialStatus, _
                                                                ByVal lInvoiceID As Long, _
                                                                ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""
        Dim lStatusID As Long

        Try
            Select Case eStatus
                Case eCustOrdFinancialStatus.ReadyToInvoice
                    lStatusID = clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice
                Case eCustOrdFinancialStatus.Invoiced
                    lStatusID = clsWMS_Variables._lServChargeFinStatusID_Invoiced
            End Select

            strReturnCode += " UPDATE [WMS_ServiceCharge] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            ' Service charges keep their status in StatusID, so this column name differs from the
            ' order tables even though the status mapping works the same way.
            strReturnCode += " [StatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [WMS_ServiceCharge].[InvoiceID] = " & lInvoiceID & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_PreInvoiceHeader] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [ID] = " & lPreInvID & vbNewLine
            ' Type code 3 restricts the join to headers that reference a service charge through
            ' NumField1.
            strReturnCode += " AND NumField4 = " & 3
            strReturnCode += " ) AS [PreInv] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [WMS_ServiceCharge] " & vbNewLine
            strReturnCode += " ON [PreInv].NumField1 = WMS_ServiceCharge.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Builds the UPDATE for WMS_ServiceCredit from a pre-invoice header with NumField4 = 4. It
    ''' uses the service credit status IDs in StatusID and sets InvoiceID to lInvoiceID.
    ''' </summary>
    Private Shared Function GetSQL_UpdateServCreditStatusDetail(ByVal lPreInvID As Long, _
                                                                ByVal eStatus As eCustOrdFinancialStatus, _
                                                                ByVal lInvoiceID As Long, _
                                                                ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""
        Dim lStatusID As Long

        Try
            Select Case eStatus
                Case eCustOrdFinancialStatus.ReadyToInvoice
                    lStatusID = clsWMS_Variables._lServCreditFinStatusID_ReadyForInvoice
                Case eCustOrdFinancialStatus.Invoiced
                    lStatusID = clsWMS_Variables._lServCreditFinStatusID_Invoiced
            End Select

            strReturnCode += " UPDATE [WMS_ServiceCredit] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [StatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [WMS_ServiceCredit].[InvoiceID] = " & lInvoiceID & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_PreInvoiceHeader] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [ID] = " & lPreInvID & vbNewLine
            ' Type code 4 restricts the join to headers that reference a service credit through
            ' NumField1.
            strReturnCode += " AND NumField4 = " & 4
            strReturnCode += " ) AS [PreInv] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [WMS_ServiceCredit] " & vbNewLine
            strReturnCode += " ON [PreInv].NumField1 = WMS_ServiceCredit.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returns either the full UPDATE or the LogCriticalError call, never an empty string once
        ' the Try body has run.
        Return strReturnCode

    End Function


#End Region

#Region "Rollback Consolidated Invoice"

    ''' <summary>
    ''' Produces one batch that undoes a consolidated invoice. It first runs four status resets, one
    ''' per source table, all driven by that invoice's lines. It then runs two deletes that remove
    ''' the service charge linked to the invoice header, together with its lines. Each part is
    ''' followed by vbNewLine, so the statements run in the order they are appended.
    ''' </summary>
    Public Shared Function GetSQL_RollbackWMSConsolidated(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            ' Runs before any builder reads the shared status IDs in clsWMS_Variables; calling a
            ' builder first would read whatever those fields held beforehand.
            clsWMS_Variables.Initialise(typConnection)

            ' If one builder fails, it returns its LogCriticalError call and the concatenation
            ' carries on. This catch only fires for exceptions raised directly in this method,
            ' such as from Initialise.
            strReturnCode = GetSQL_RollbackCustOrdStatusConsol(lInvoiceID, typConnection) & vbNewLine
            strReturnCode += GetSQL_RollbackReceiptStatusConsol(lInvoiceID, typConnection) & vbNewLine
            strReturnCode += GetSQL_RollbackServchargeStatusConsol(lInvoiceID, typConnection) & vbNewLine
            strReturnCode += GetSQL_RollbackServCreditStatusConsol(lInvoiceID, typConnection) & vbNewLine
            ' Appended last, so the status resets run first, including the one on
            ' WMS_ServiceCharge, before the linked charge rows are deleted.
            strReturnCode += GetSQL_RollbackAssociatedServiceCharges(lInvoiceID, typConnection) & vbNewLine

        Catch ex As Exception
            ' On failure here, the whole batch is discarded and only the LogCriticalError call is
            ' returned.
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Resets customer orders on a consolidated invoice to the ready-for-invoice status and clears
    ''' their InvoiceID to 0. It finds them through FMS_InvoiceLines rows with InvoiceHeaderID =
    ''' lInvoiceID and NumField7 = 1, so one invoice can release many orders. For invoice 900 with
    ''' three such lines pointing at orders 5, 6 and 7, all three are reset.
    ''' </summary>
    Private Shared Function GetSQL_RollbackCustOrdStatusConsol(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            ' Rollback always targets ready-for-invoice; there is no status parameter here, unlike
            ' the pre-invoice update builders.
            Dim lStatusID As Long = clsWMS_Variables._lCustOrdFinStatusID_ReadyForInvoice

            strReturnCode += " UPDATE [CustomerOrder] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [FinancialStatusID] = " & lStatusID & vbNewLine
            ' InvoiceID 0 marks the order as no longer tied to an invoice.
            strReturnCode += ", [CustomerOrder].[InvoiceID] = 0 " & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            ' Consolidated invoices list their sources on invoice lines, so the lookup uses
            ' FMS_InvoiceLines rather than the header.
            strReturnCode += "       [FMS_InvoiceLines] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [InvoiceHeaderID] = " & lInvoiceID & vbNewLine
            ' On invoice lines the type code lives in NumField7, not NumField4 as on headers; 1
            ' selects customer order lines.
            strReturnCode += " AND NumField7 = " & 1
            strReturnCode += " ) AS [Invoice] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [CustomerOrder] " & vbNewLine
            strReturnCode += " ON [Invoice].NumField1 = CustomerOrder.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Resets stock orders referenced by lines of the consolidated invoice whose NumField7 is 2.
    ''' Each gets the receipt ready-for-invoice status and InvoiceID 0.
    ''' </summary>
    Private Shared Function GetSQL_RollbackReceiptStatusConsol(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            Dim lStatusID As Long = clsWMS_Variables._lReceiptFinStatusID_ReadyForInvoice

            strReturnCode += " UPDATE [StockOrder] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [FinancialStatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [StockOrder].[InvoiceID] = 0" & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_InvoiceLines] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [InvoiceHeaderID] = " & lInvoiceID & vbNewLine
            ' Type code 2 on the line selects stock orders; NumField1 of the same line carries the
            ' StockOrder ID used in the join.
            strReturnCode += " AND NumField7 = " & 2
            strReturnCode += " ) AS [Invoice] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [StockOrder] " & vbNewLine
            strReturnCode += " ON [Invoice].NumField1 = StockOrder.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Resets service charges referenced by lines of the consolidated invoice whose NumField7 is 3.
    ''' Each gets the service charge ready-for-invoice status in StatusID and InvoiceID 0.
    ''' </summary>
    Private Shared Function GetSQL_RollbackServChargeStatusConsol(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            Dim lStatusID As Long = clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice

            strReturnCode += " UPDATE [WMS_ServiceCharge] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [StatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [WMS_ServiceCharge].[InvoiceID] = 0" & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_InvoiceLines] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [InvoiceHeaderID] = " & lInvoiceID & vbNewLine
            ' Type code 3 selects lines that point at WMS_ServiceCharge rows through NumField1.
            strReturnCode += " AND NumField7 = " & 3
            strReturnCode += " ) AS [Invoice] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [WMS_ServiceCharge] " & vbNewLine
            strReturnCode += " ON [Invoice].NumField1 = WMS_ServiceCharge.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Resets service credits referenced by lines of the consolidated invoice whose NumField7 is 4.
    ''' Each gets the service credit ready-for-invoice status in StatusID and InvoiceID 0.
    ''' </summary>
    Private Shared Function GetSQL_RollbackServCreditStatusConsol(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            Dim lStatusID As Long = clsWMS_Variables._lServCreditFinStatusID_ReadyForInvoice

            strReturnCode += " UPDATE [WMS_ServiceCredit] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [StatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [WMS_ServiceCredit].[InvoiceID] = 0" & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_InvoiceLines] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [InvoiceHeaderID] = " & lInvoiceID & vbNewLine
            ' Type code 4 selects lines that point at WMS_ServiceCredit rows through NumField1.
            strReturnCode += " AND NumField7 = " & 4
            strReturnCode += " ) AS [Invoice] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [WMS_ServiceCredit] " & vbNewLine
            strReturnCode += " ON [Invoice].NumField1 = WMS_ServiceCredit.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Builds two DELETE statements that remove the service charge whose ID is stored in NumField3
    ''' of invoice header lInvoiceID, together with all of its WMS_ServiceChargeLine rows. If
    ''' NumField3 matches no charge, both statements delete nothing. It is public and does not call
    ''' Initialise, since it reads no shared status IDs.
    ''' </summary>
    Public Shared Function GetSQL_RollbackAssociatedServiceCharges(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try

            ' Lines are deleted first because this statement reaches them through a join on
            ' WMS_ServiceCharge. If the parent charge were deleted first, the join would find
            ' nothing and the lines would be left behind.
            strReturnCode = "DELETE WMS_ServiceChargeLine FROM WMS_ServiceChargeLine "
            strReturnCode += " INNER JOIN WMS_ServiceCharge ON WMS_ServiceCharge.ID = WMS_ServiceChargeLine.ServiceChargeID "
            strReturnCode += " INNER JOIN FMS_InvoiceHeader ON FMS_InvoiceHeader.NumField3 = WMS_ServiceCharge.ID "
            ' The vbNewLine separates the two DELETEs so they run as separate statements in one
            ' batch.
            strReturnCode += " WHERE FMS_InvoiceHeader.ID = " & lInvoiceID & vbNewLine
            ' Removes the charge row itself once its lines are gone, matched by the same NumField3
            ' link on the invoice header.
            strReturnCode += "DELETE WMS_ServiceCharge FROM WMS_ServiceCharge "
            strReturnCode += " INNER JOIN FMS_InvoiceHeader ON FMS_InvoiceHeader.NumField3 = WMS_ServiceCharge.ID "
            strReturnCode += " WHERE FMS_InvoiceHeader.ID = " & lInvoiceID

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

#End Region

#Region "Rollback InvoiceDetail"

    ''' <summary>
    ''' Produces the rollback batch for an invoice built from a single source row. It resets the
    ''' status and clears InvoiceID on the one record named by the invoice header. Unlike the
    ''' consolidated rollback, it reads no invoice lines and deletes no service charges.
    ''' </summary>
    Public Shared Function GetSQL_RollbackWMSDetail(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars)

        Dim strReturnCode As String = ""

        Try
            ' Must run before the four builders below, because each of them reads a
            ' ready-for-invoice status ID from clsWMS_Variables.
            clsWMS_Variables.Initialise(typConnection)

            ' All four resets are included, but only the one whose type code matches the header's
            ' NumField4 can update a row; the other three join nothing.
            strReturnCode = GetSQL_RollbackCustOrdStatusDetail(lInvoiceID, typConnection) & vbNewLine
            strReturnCode += GetSQL_RollbackReceiptStatusDetail(lInvoiceID, typConnection) & vbNewLine
            strReturnCode += GetSQL_RollbackServChargeStatusDetail(lInvoiceID, typConnection) & vbNewLine
            strReturnCode += GetSQL_RollbackServCreditStatusDetail(lInvoiceID, typConnection) & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Resets the customer order named by invoice header lInvoiceID to the ready-for-invoice status
    ''' and sets its InvoiceID to 0. The reset applies only when the header's NumField4 is 1.
    ''' </summary>
    Private Shared Function GetSQL_RollbackCustOrdStatusDetail(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            Dim lStatusID As Long = clsWMS_Variables._lCustOrdFinStatusID_ReadyForInvoice

            strReturnCode += " UPDATE [CustomerOrder] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [FinancialStatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [CustomerOrder].[InvoiceID] = 0 " & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            ' Detail invoices carry their source reference on the header itself, in NumField1, so
            ' at most one row per table is matched.
            strReturnCode += "       [FMS_InvoiceHeader] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [ID] = " & lInvoiceID & vbNewLine
            ' Header type code 1 means NumField1 holds a CustomerOrder ID; any other code leaves
            ' this statement with no rows to update.
            strReturnCode += " AND NumField4 = " & 1
            strReturnCode += " ) AS [Invoice] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [CustomerOrder] " & vbNewLine
            strReturnCode += " ON [Invoice].NumField1 = CustomerOrder.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Resets the stock order named by invoice header lInvoiceID when its NumField4 is 2. The order
    ''' gets the receipt ready-for-invoice status and InvoiceID 0.
    ''' </summary>
    Private Shared Function GetSQL_RollbackReceiptStatusDetail(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            Dim lStatusID As Long = clsWMS_Variables._lReceiptFinStatusID_ReadyForInvoice

            strReturnCode += " UPDATE [StockOrder] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [FinancialStatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [StockOrder].[InvoiceID] = 0 " & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_InvoiceHeader] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [ID] = " & lInvoiceID & vbNewLine
            ' Type code 2 on the header selects the stock order branch.
            strReturnCode += " AND NumField4 = " & 2
            strReturnCode += " ) AS [Invoice] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [StockOrder] " & vbNewLine
            strReturnCode += " ON [Invoice].NumField1 = StockOrder.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Resets the service charge named by invoice header lInvoiceID when its NumField4 is 3. The
    ''' charge gets the service charge ready-for-invoice status in StatusID and InvoiceID 0.
    ''' </summary>
    Private Shared Function GetSQL_RollbackServChargeStatusDetail(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            Dim lStatusID As Long = clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice

            strReturnCode += " UPDATE [WMS_ServiceCharge] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [StatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [WMS_ServiceCharge].[InvoiceID] = 0 " & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_InvoiceHeader] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [ID] = " & lInvoiceID & vbNewLine
            ' Type code 3 on the header selects the service charge branch.
            strReturnCode += " AND NumField4 = " & 3
            strReturnCode += " ) AS [Invoice] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [WMS_ServiceCharge] " & vbNewLine
            strReturnCode += " ON [Invoice].NumField1 = WMS_ServiceCharge.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Resets the service credit named by invoice header lInvoiceID when its NumField4 is 4. The
    ''' credit gets the service credit ready-for-invoice status in StatusID and InvoiceID 0.
    ''' </summary>
    Private Shared Function GetSQL_RollbackServCreditStatusDetail(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnCode As String = ""

        Try
            Dim lStatusID As Long = clsWMS_Variables._lServCreditFinStatusID_ReadyForInvoice

            strReturnCode += " UPDATE [WMS_ServiceCredit] " & vbNewLine
            strReturnCode += " SET " & vbNewLine
            strReturnCode += " [StatusID] = " & lStatusID & vbNewLine
            strReturnCode += ", [WMS_ServiceCredit].[InvoiceID] = 0 " & vbNewLine
            strReturnCode += " FROM " & vbNewLine
            strReturnCode += " ( " & vbNewLine
            strReturnCode += "   SELECT " & vbNewLine
            strReturnCode += "     [ID] " & vbNewLine
            strReturnCode += "    ,[NumField1] " & vbNewLine
            strReturnCode += "   FROM " & vbNewLine
            strReturnCode += "       [FMS_InvoiceHeader] " & vbNewLine
            strReturnCode += "   WHERE " & vbNewLine
            strReturnCode += "   [ID] = " & lInvoiceID & vbNewLine
            ' Type code 4 on the header selects the service credit branch.
            strReturnCode += " AND NumField4 = " & 4
            strReturnCode += " ) AS [Invoice] " & vbNewLine
            strReturnCode += " INNER JOIN " & vbNewLine
            strReturnCode += " [WMS_ServiceCredit] " & vbNewLine
            strReturnCode += " ON [Invoice].NumField1 = WMS_ServiceCredit.[ID] " & vbNewLine

        Catch ex As Exception
            strReturnCode = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The caller gets either this UPDATE or, after a failure, the LogCriticalError call naming
        ' this method.
        Return strReturnCode

    End Function

#End Region

End Class
