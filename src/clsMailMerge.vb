''' <summary>
''' Produces the data view that fills a mail-merge document or export for one record. The export
''' type selects a parameter naming a stored SQL statement. The statement text is loaded, its
''' document ID placeholders are filled, and type-specific placeholders are filled through
''' clsMailMerge_SQLStatement. A WHERE clause on the reference ID is then appended and the query is
''' run. Numeric columns in the first result row are defaulted and formatted, and any failure is
''' reported through the connection's error handler and yields Nothing instead of a view.
''' </summary>
Public Class clsMailMerge : Implements IDisposable

#Region " Class Methods "

    ''' <summary>
    ''' Adjusts the first row of the merge result in place. For each Double, Single or Decimal
    ''' column, a null becomes 0 and any other value is rewritten through the processor's
    ''' FormatNumber with the "DecimalTwo" format. Returns False only when the view or its table is
    ''' missing (reported here) or an exception is caught; the caller then drops the view.
    ''' </summary>
    Private Overloads Shared Function SetDefaultValueToMailMergeDataview(ByRef dtvMailMerge As DataView, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False

        Try
            With dtvMailMerge
                If dtvMailMerge Is Nothing OrElse .Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Else

                    'There is no data, so use the empty data.
                    If (.Count < 1) Then
                        bOK = True
                        Return bOK
                    End If

                    ' Only row 0 is changed; any further rows keep their raw values.
                    Dim iColIndex As Integer
                    For iColIndex = 0 To CInt(.Table.Columns.Count) - 1

                        ' Matching is on the .NET type name, so integer, date and string columns
                        ' are left untouched. Example: a Decimal column holding DBNull in row 0
                        ' becomes 0.
                        Select Case .Table.Columns(iColIndex).DataType.Name

                            Case "Double", "Single", "Decimal"
                                If IsDBNull(.Item(0).Item(iColIndex)) Then
                                    .Item(0).Item(iColIndex) = 0
                                Else
                                    ' The cell goes through CDbl first, so a Decimal value is
                                    ' formatted as a Double.
                                    .Item(0).Item(iColIndex) = typConnection.mlpProcessor.FormatNumber(CDbl(.Item(0).Item(iColIndex)), "DecimalTwo")
                                End If

                        End Select

                    Next
                End If

            End With

            bOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Resolves the export type to the name of its stored SQL statement. The EXPORT_MAILING_TYPE
    ''' parameter is searched by NumField1 with the enum value, and its TextField1 holds the name. A
    ''' blank name is reported and returned as "", which GetMailMergeData treats as a stop.
    ''' </summary>
    Private Shared Function GetGridConfigName(ByVal eMailMergeInfoType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As String
        Dim sGridName As String = ""

        Try
            '-============== Document Template (Start)
            Dim sDocumentTemplateType As String = ""

            sDocumentTemplateType = typConnection.prmParameters.GetParamClass("EXPORT_MAILING_TYPE", ManageParameters.SearchParam_SortByTypes.NumField1, eMailMergeInfoType).TextField1

            If sDocumentTemplateType.Trim = "" Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "EXPORT_MAILING_TYPE".ToString & " for [" & eMailMergeInfoType.ToString & "] cannot be found.", MsgBoxStyle.Critical)
                Return sGridName
            End If

            sGridName = sDocumentTemplateType

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sGridName
    End Function

    ''' <summary>
    ''' Returns the mail-merge view for record lReferenceID of the given export type, or Nothing
    ''' when any step fails. lReferenceID_2 fills %DocumentID_2% and defaults to 0.
    ''' </summary>
    Public Shared Function GetMailMergeData(ByVal eMailMergeInfoType As EnumEmailAndExportType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional lReferenceID_2 As Long = 0) As DataView
        Dim dtrInfo As DataView = Nothing

        Try
            Dim sGridName As String = ""

            sGridName = clsMailMerge.GetGridConfigName(eMailMergeInfoType, typConnection)

            If sGridName.Trim = "" Then
                Exit Function
            End If

            ' An unknown statement name yields an empty builder, which the length check below
            ' catches.
            Dim stbSQLStatement As System.Text.StringBuilder = clsMailMerge_SQLStatement.GetSQLStatement(sGridName, typConnection)

            ' The Long is turned into text implicitly. Example: ID 1234 turns %DocumentID% into
            ' 1234, and an omitted second ID makes %DocumentID_2% become 0.
            stbSQLStatement.Replace("%DocumentID%", lReferenceID)
            stbSQLStatement.Replace("%DocumentID_2%", lReferenceID_2)

            If stbSQLStatement.Length < 1 Then
                Exit Function
            End If

            Dim stbSQLStatement_WHERE As String = ""
            Dim lFinanceID As Long
            Dim bOK As Boolean = True

            ' Each type picks the WHERE clause for its key table. Only invoice, credit note,
            ' debtor statement, consignment and pallet load types run the extra placeholder
            ' replacement. Every other type keeps bOK True and runs with only the document ID and
            ' language placeholders filled.
            Select Case eMailMergeInfoType

                Case EnumEmailAndExportType.Invoice, EnumEmailAndExportType.CreditNotes, EnumEmailAndExportType.ServiceInvoice, EnumEmailAndExportType.ServiceCreditNote, EnumEmailAndExportType.ConsignInvoiceCustSummary

                    ' The debtor comes from the invoice header. A CustID below 1 makes
                    ' ReplaceMailMergeSQL return False, which is reported below.
                    lFinanceID = clsInvoiceHeader.GetFMS_InvoiceHeader(lReferenceID, typConnection).CustID
                    stbSQLStatement_WHERE = " WHERE [fms_invoiceheader].[ID] = " & lReferenceID
                    bOK = clsMailMerge_SQLStatement.ReplaceMailMergeSQL(sGridName, stbSQLStatement, lFinanceID, eMailMergeInfoType, typConnection)

                ' For a debtor statement the reference ID is itself the debtor ID.
                Case EnumEmailAndExportType.DebtorStatement
                    lFinanceID = lReferenceID
                    stbSQLStatement_WHERE = " WHERE [Debtor].[ID] = " & lFinanceID
                    bOK = clsMailMerge_SQLStatement.ReplaceMailMergeSQL(sGridName, stbSQLStatement, lFinanceID, eMailMergeInfoType, typConnection)

                ' Consignment types fill consignment-based placeholders, so a reference ID below 1
                ' fails the merge.
                Case EnumEmailAndExportType.Consignment_ForDepot, EnumEmailAndExportType.Consignment_ForWebUser, EnumEmailAndExportType.Consignment_ForWebUser_ConnoteChanged, EnumEmailAndExportType.Consignment_ForDebtor
                    stbSQLStatement_WHERE = " WHERE [TMS_Consignment].[ID] = " & lReferenceID
                    bOK = clsMailMerge_SQLStatement.ReplaceMailMergeSQL_Consignment(sGridName, stbSQLStatement, lReferenceID, eMailMergeInfoType, typConnection)

                Case EnumEmailAndExportType.Consignment_POD
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                    bOK = clsMailMerge_SQLStatement.ReplaceMailMergeSQL_Consignment(sGridName, stbSQLStatement, lReferenceID, eMailMergeInfoType, typConnection)

                Case EnumEmailAndExportType.Remittance
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.PurchaseOrder, EnumEmailAndExportType.PurchaseForecast
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.PalletLoad
                    stbSQLStatement_WHERE = " WHERE [WMS_PalletLoad].[ID] = " & lReferenceID

                    ' The fixed value 99 passes the debtor-ID check in ReplaceMailMergeSQL, so the
                    ' shared replacements run and %DebtorID% becomes 99.
                    bOK = clsMailMerge_SQLStatement.ReplaceMailMergeSQL(sGridName, stbSQLStatement, 99, eMailMergeInfoType, typConnection)
                Case EnumEmailAndExportType.CRM_Notes
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.CreditorInvoice
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.SubcontractorPayment
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.SupportNote_NewEntry, EnumEmailAndExportType.SupportNote_Overdue, EnumEmailAndExportType.SupportNote_Closed
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.DataWizardReport, EnumEmailAndExportType.DataWizardForm
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.PreDeliveryConfirmation
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.CustomerOrderImportExceptions
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.SalesOrderQuote, EnumEmailAndExportType.ProFormaInvoice_SalesQuote, EnumEmailAndExportType.ProFormaInvoice_SalesOrder
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.RejectedCustomerOrder
                    ' This type filters on EmailLogLines.ID rather than on a bare [ID].
                    stbSQLStatement_WHERE = " WHERE EmailLogLines.ID = " & lReferenceID
                Case EnumEmailAndExportType.StockOrder
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.ConsignPreDelivery
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.ManifestNonScannedConsignmentAlert
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.Consignment_AuditLog
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                Case EnumEmailAndExportType.Consignment_InTransit_Alert
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID
                ' Any unlisted type filters on [ID] and skips the placeholder replacement.
                Case Else
                    stbSQLStatement_WHERE = " WHERE [ID] = " & lReferenceID

            End Select


            ' The builder is passed ByRef to the replacement methods, so it is checked again
            ' before use.
            If stbSQLStatement Is Nothing Then
                bOK = False
            End If

            ' bOK is False when a replacement method rejected its ID (below 1) or one of its steps
            ' failed; the message names the statement.
            If Not bOK Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "System failed to replace internal variable for SQL Statement [" & sGridName & "].", MsgBoxStyle.Critical)
                Exit Function
            End If

            ' The WHERE clause goes after the whole statement, so each stored statement must end
            ' where a WHERE can follow. Example: debtor 42 gives the statement text, the line
            ' break added by the replacement method, then WHERE [Debtor].[ID] = 42.
            stbSQLStatement.Append(stbSQLStatement_WHERE)

            Dim dtvInfo As DataView = typConnection.dbcConnector.GetDataView(stbSQLStatement.ToString)

            stbSQLStatement.Clear()

            ' Row 0 is defaulted and formatted in place; a missing view or table is reported there
            ' and leaves the result as Nothing.
            If Not SetDefaultValueToMailMergeDataview(dtvInfo, typConnection) Then
                Exit Function
            End If

            dtrInfo = dtvInfo


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return dtrInfo
    End Function
#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call; all methods are Shared, so instances hold nothing to release.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
