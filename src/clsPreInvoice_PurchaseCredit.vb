' Turns a purchase credit into a stored invoice: a header, one line per credit line that is not
' deleted, sublines for serial or batch details, and one line per non-zero extra charge.
' CreateInvoice loads the credit and its children when the caller did not supply them. It then
' asks GetInvoice to build the in-memory invoice and writes the header, lines and sublines in
' parent-to-child order, reading back each new identity for the child rows. Finally it marks the
' credit as invoiced. Lookup IDs and the extra-charge label are cached in shared fields after
' their first successful load and reused by later calls.
Imports DBConnector

Public Class clsPreInvoice_PurchaseCredit

    ''' <summary>
    ''' Cached invoice record type ID; while it is zero, GetInvoice reloads both this and
    ''' _lPurchaseCreditTypeID.
    ''' </summary>
    Private Shared _lInvoiceTypeID As Long
    ''' <summary>
    ''' Invoice run type for purchase credits, written to the header's NumField10; it is only
    ''' refreshed together with _lInvoiceTypeID.
    ''' </summary>
    Private Shared _lPurchaseCreditTypeID As Long
    ''' <summary>
    ''' Financial status written to the credit once it is invoiced; it is loaded on first use and
    ''' reused while non-zero.
    ''' </summary>
    Private Shared _lInvoicedStatusID As Long

    ''' <summary>
    ''' Translated label put in TextField4 of every extra-charge invoice line; it is fetched again
    ''' only while blank.
    ''' </summary>
    Private Shared _sExtraCharge As String

    ''' <summary>
    ''' Method will create an invoice for a given PurchaseCreditID
    ''' </summary>
    ''' <param name="lPurchaseCreditID"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="typPurchaseCredit"></param>
    ''' <param name="bFromTransaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateInvoice(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars, Optional ByRef typPurchaseCredit As cls_PurchaseCredit = Nothing, Optional ByVal bFromTransaction As Boolean = False) As Boolean
        ' Any exception is reported through the error handler and makes the function return False.
        Try

            Dim InvoiceHeader As New cls_FMS_InvoiceHeader
            Dim sSQL As String = ""

            'Set the Invoiced Status ID global variable 
            If _lInvoicedStatusID = 0 Then _lInvoicedStatusID = Val(typConnection.prmParameters.GetParamID("PURCHASE_CREDIT_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, ePurchaseCreditFinStatus.Invoiced, SearchParam_SortByTypes.ID))

            ' The credit is reloaded whenever none is supplied or it has no ID. Because the
            ' parameter is ByRef, the caller's variable receives the loaded credit with its lines,
            ' batch details and extra charges.
            If typPurchaseCredit Is Nothing OrElse typPurchaseCredit.ID = 0 Then
                'Get the PC records if we haven't passed one over 
                typPurchaseCredit = clsPurchaseCredit.GetPurchaseCredit(lPurchaseCreditID, typConnection)

                'Check if the purchase credit was retrieved and get information
                If typPurchaseCredit.ID = 0 Then Return False

                'Get all information from records
                Dim dvPurchaseCreditLines, dvPurchaseCreditBatchDetail, dvPurchaseCreditExtraCharges As DataView
                dvPurchaseCreditLines = clsPurchaseCreditLine.GetPurchaseCreditLines(typPurchaseCredit.ID, typConnection)
                dvPurchaseCreditBatchDetail = clsPurchaseCreditBatchDetail.GetPurchaseCreditBatchDetails(typPurchaseCredit.ID, typConnection)
                dvPurchaseCreditExtraCharges = clsPurchaseCreditExtraCharges.GetPurchaseCreditExtraChargesDV(typPurchaseCredit.ID, typConnection)

                ' Only a missing lines view aborts here; an empty view gives an empty lines array,
                ' because ReDim to Count - 1 = -1 creates a zero-length array.
                If dvPurchaseCreditLines Is Nothing Then Return False

                'Populate information into the structure
                ReDim typPurchaseCredit.PurchaseCreditLines(dvPurchaseCreditLines.Count - 1)
                Dim typPurchaseCreditLines As cls_PurchaseCreditLine
                Dim typPurchaseCreditBatchDetail As cls_PurchaseCreditBatchDetail
                Dim typPurchaseCreditExtraCharges As cls_PurchaseCreditExtraCharges
                For i As Integer = 0 To dvPurchaseCreditLines.Count - 1
                    'Get all PC lines
                    typPurchaseCreditLines = clsPurchaseCreditLine.Populate_PurchaseCreditLine(dvPurchaseCreditLines, typConnection, i)
                    typPurchaseCredit.PurchaseCreditLines(i) = typPurchaseCreditLines

                    'Get all related serial batch numbers to each PC Line  dvPurchaseCreditLines 
                    dvPurchaseCreditBatchDetail.RowFilter = "PurchaseCreditLineID = " & typPurchaseCreditLines.ID

                    For iSerialBatchCount As Integer = 0 To dvPurchaseCreditBatchDetail.Count - 1
                        typPurchaseCreditBatchDetail = clsPurchaseCreditBatchDetail.Populate_PurchaseCreditBatchDetail(dvPurchaseCreditBatchDetail, typConnection, iSerialBatchCount)
                        typPurchaseCredit.PurchaseCreditLines(i).BatchDetailLines.Add(typPurchaseCreditBatchDetail)
                    Next
                Next

                'Get all extra charges 
                ReDim typPurchaseCredit.PurchaseCreditExtraCharges(dvPurchaseCreditExtraCharges.Count - 1)
                For i As Integer = 0 To dvPurchaseCreditExtraCharges.Count - 1
                    typPurchaseCreditExtraCharges = clsPurchaseCreditExtraCharges.Populate_PurchaseCreditExtraCharges(dvPurchaseCreditExtraCharges, typConnection, i)
                    typPurchaseCredit.PurchaseCreditExtraCharges(i) = typPurchaseCreditExtraCharges
                Next
            End If


            'Get the Invoice from the purchase credit
            InvoiceHeader = GetInvoice(typPurchaseCredit, typConnection)

            ' With bFromTransaction the caller owns the transaction; this method neither begins,
            ' commits nor rolls it back.
            If Not bFromTransaction AndAlso Not typConnection.dbcConnector.BeginTransaction Then Return False

            'Create the Invoice Header
            Dim sVariable As String = " @InvNo "
            ' Declaring the invoice number as a SQL variable and setting it from the generated
            ' expression lets the header insert in the same batch use the number without a
            ' separate round trip.
            sSQL &= "DECLARE " & sVariable & " AS Varchar(50) " & vbNewLine
            sSQL &= " SET " & sVariable & " = (" & clsCommonFunctions.GenerateNumber("INVOICE", typConnection, "", "", False) & ")"
            sSQL &= clsInvoiceHeader.GetSQL_Insert_FMS_InvoiceHeader(InvoiceHeader, typConnection, sVariable)

            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess Then
                ' The header ID is read from Identity right after the header batch runs, so no
                ' other insert may come between them.
                InvoiceHeader.ID = typConnection.dbcConnector.Identity()
                typPurchaseCredit.InvoiceID = InvoiceHeader.ID

                'Create and Insert the Invoice Lines
                sSQL = ""

                ' Each line is inserted before its sublines because each subline needs the line's
                ' new identity as its InvoiceLineID.
                For i As Integer = 0 To InvoiceHeader.InvoiceLines.Length - 1

                    InvoiceHeader.InvoiceLines(i).InvoiceHeaderID = InvoiceHeader.ID

                    'Insert the line 
                    sSQL = clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(InvoiceHeader.InvoiceLines(i), typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If Not bSuccess Then Exit For

                    'Get the just inserted invoice line id
                    InvoiceHeader.InvoiceLines(i).ID = typConnection.dbcConnector.Identity

                    With InvoiceHeader.InvoiceLines(i)
                        'Insert the sub lines
                        For j As Integer = 0 To .InvoiceSublines.Length - 1

                            .InvoiceSublines(j).InvoiceLineID = .ID
                            sSQL = InvoiceSubline.GetSQL_Insert_FMS_InvoiceSublines(.InvoiceSublines(j), typConnection)
                            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                            If Not bSuccess Then Exit For

                        Next
                    End With

                    ' A failed subline insert only leaves the inner loop, so this check carries
                    ' the failure out of the line loop too.
                    If Not bSuccess Then Exit For
                Next
            End If

            'Update the purchase credit record 
            If bSuccess Then
                With typPurchaseCredit
                    .InvoiceID = InvoiceHeader.ID
                    .FinancialStatusID = _lInvoicedStatusID

                    sSQL = " UPDATE PurchaseCredit "
                    sSQL &= "   SET InvoiceID = " & InvoiceHeader.ID
                    sSQL &= "     , FinancialStatusID = " & _lInvoicedStatusID
                    sSQL &= " WHERE ID = " & lPurchaseCreditID
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                End With
            End If

            'Transaction
            If Not bFromTransaction Then
                ' A failed commit also counts as failure, so the rollback and the error report
                ' below run in that case as well.
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction

                If Not bSuccess Then
                    'Report an error
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the credit onto a new invoice header without touching the database, apart from
    ''' parameter and area lookups. Returns Nothing if any mapping step throws.
    ''' </summary>
    Public Shared Function GetInvoice(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceHeader
        Try

            'set the invoice type id.
            If _lInvoiceTypeID = 0 Then
                _lInvoiceTypeID = Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, eInvoiceRecordType.Invoice, SearchParam_SortByTypes.ID))
                _lPurchaseCreditTypeID = Val(typConnection.prmParameters.GetParamID("INVOICE_RUN_TYPE", ManageParameters.SearchParam_Types.NumField1, eInvoiceRunType.PurchaseCredit, SearchParam_SortByTypes.ID))
            End If

            If _sExtraCharge = "" Then _sExtraCharge = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Extra Charge", SearchParam_SortByTypes.Description)

            Dim InvoiceHeader As New cls_FMS_InvoiceHeader
            Dim sArea As String = ""
            ' sArea is handed to GetDetails with the receiver area ID, searching by ID. Whatever
            ' it then holds is stored in the header's TextField4.
            With New clsPickupDeliveryArea
                .GetDetails(typPurchaseCredit.ReceiverAreaID, sArea, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            End With

            '==========================================================
            'Purchase Credit header
            With InvoiceHeader
                .Type_InvCred = _lInvoiceTypeID
                .CustID = typPurchaseCredit.ChargedID
                .CustCode = typPurchaseCredit.Customer.DebtorNo
                .CustName = typPurchaseCredit.Customer.DebtorName
                .CustContact = typPurchaseCredit.Customer.OperationalContactPerson
                '----------
                'Address & Receiver information
                .CustAddrID = typPurchaseCredit.Customer.PostalAddressID
                .ReceiverID = typPurchaseCredit.ReceiverID
                .ReceiverAddrID = typPurchaseCredit.ReceiverAddressID
                ' Left$ caps text to the width given. For example, a receiver name of 60
                ' characters keeps its first 50.
                .ReceiverCode = Left$(typPurchaseCredit.ReceiverName, 50)

                '----------
                'Total Amounts
                .TotalAmount = typPurchaseCredit.TotalAmount
                .TotalTax = typPurchaseCredit.Tax
                .SubTotal = typPurchaseCredit.SubTotal
                .TotalExtras = typPurchaseCredit.TotalExtraCharges
                .ConsolidateInv = YesNoType.No

                '----------
                .Notes = typPurchaseCredit.Notes
                .LanguageID = typConnection.chlHandler.Language.CurrentLanguageID

                '==========================================================
                'Text1
                .TextField1 = typPurchaseCredit.CreditNo

                '==========================================================
                'Text4
                .TextField4 = sArea

                '==========================================================
                'Text5
                .TextField5 = typPurchaseCredit.Reference

                '==========================================================
                'Text7
                .TextField7 = typPurchaseCredit.ConsignmentRef

                '==========================================================
                'Text11
                .TextField11 = Left$(typPurchaseCredit.Instructions, 500)

                '==========================================================
                'Text13
                .TextField13 = typPurchaseCredit.Reference

                '==========================================================
                'Numeric1
                .NumField1 = typPurchaseCredit.ID

                '==========================================================
                'Numeric3 = WarehouseID
                .NumField3 = typPurchaseCredit.WarehouseID

                '==========================================================
                'Numeric6
                .NumField6 = typPurchaseCredit.ReceiverAreaID

                '==========================================================
                'Numeric8 = CarrierID
                .NumField8 = typPurchaseCredit.CarrierID

                '==========================================================
                'Numeric10 = InvoiceRunTypeID
                .NumField10 = _lPurchaseCreditTypeID

                '==========================================================
                'Date1
                .DateField1 = typPurchaseCredit.InvoiceDate

                '==========================================================
                'Date2
                .DateField2 = typPurchaseCredit.DespatchDate

                '==========================================================
                'Date3
                .DateField3 = typPurchaseCredit.CreditDate

                '==========================================================
                ReDim .InvoiceLines(-1)

            End With

            With typPurchaseCredit
                Dim typInvoiceLine As cls_FMS_InvoiceSublines = New cls_FMS_InvoiceSublines
                Dim iIndex As Integer
                Dim iLen As Integer
                For i As Integer = 0 To .PurchaseCreditLines.Length - 1
                    Dim typPurchaseCreditLine As cls_PurchaseCreditLine = .PurchaseCreditLines(i)

                    'Lines
                    If Not typPurchaseCreditLine._IsDeleted Then
                        iIndex = InvoiceHeader.InvoiceLines.Length
                        ReDim Preserve InvoiceHeader.InvoiceLines(iIndex)

                        InvoiceHeader.InvoiceLines(iIndex) = New cls_FMS_InvoiceLines

                        InvoiceHeader.InvoiceLines(iIndex).TextField1 = typPurchaseCreditLine._ProductCode
                        InvoiceHeader.InvoiceLines(iIndex).TextField2 = Left$(typPurchaseCreditLine._ProductDesc, 100)
                        InvoiceHeader.InvoiceLines(iIndex).TextField3 = typPurchaseCreditLine._ProductUOMCode
                        ' For product lines TextField4 carries the credit line number; for
                        ' extra-charge lines it carries the translated label instead.
                        InvoiceHeader.InvoiceLines(iIndex).TextField4 = typPurchaseCreditLine.LineNumber
                        InvoiceHeader.InvoiceLines(iIndex).TextField5 = ""
                        InvoiceHeader.InvoiceLines(iIndex).TextField6 = ""
                        InvoiceHeader.InvoiceLines(iIndex).NumField1 = typPurchaseCreditLine.LineTotal
                        InvoiceHeader.InvoiceLines(iIndex).NumField2 = typPurchaseCreditLine.Tax
                        InvoiceHeader.InvoiceLines(iIndex).NumField3 = typPurchaseCreditLine.LineExtendedCost
                        InvoiceHeader.InvoiceLines(iIndex).NumField4 = typPurchaseCreditLine.QtyDespatched
                        InvoiceHeader.InvoiceLines(iIndex).NumField5 = typPurchaseCreditLine.UnitCost
                        InvoiceHeader.InvoiceLines(iIndex).NumField6 = 0
                        InvoiceHeader.InvoiceLines(iIndex).NumField7 = typPurchaseCreditLine.QtyCredited
                        InvoiceHeader.InvoiceLines(iIndex).NumField8 = typPurchaseCreditLine.TaxID
                        InvoiceHeader.InvoiceLines(iIndex).NumField9 = typPurchaseCreditLine.ProductID
                        InvoiceHeader.InvoiceLines(iIndex).NumField10 = 0
                        InvoiceHeader.InvoiceLines(iIndex).Notes = typPurchaseCreditLine.Notes

                        'Sub-Lines
                        ReDim InvoiceHeader.InvoiceLines(iIndex).InvoiceSublines(-1)
                        For j As Integer = 0 To typPurchaseCreditLine.BatchDetailLines.Count - 1
                            iLen = InvoiceHeader.InvoiceLines(iIndex).InvoiceSublines.Length

                            ' Batch details with a blank SerialBatch produce no subline, so a line
                            ' can end up with fewer sublines than batch details, or none.
                            If typPurchaseCreditLine.BatchDetailLines(j).SerialBatch <> "" Then

                                ReDim Preserve InvoiceHeader.InvoiceLines(iIndex).InvoiceSublines(iLen)

                                ' A fresh object is created for each subline so that array slots
                                ' never share one instance.
                                typInvoiceLine = New cls_FMS_InvoiceSublines

                                typInvoiceLine.NumField1 = typPurchaseCreditLine.BatchDetailLines(j).QtyCredited
                                typInvoiceLine.NumField2 = typPurchaseCreditLine.BatchDetailLines(j).QtyDespatched
                                typInvoiceLine.NumField3 = typPurchaseCreditLine.BatchDetailLines(j).GradeID
                                typInvoiceLine.TextField1 = typPurchaseCreditLine.BatchDetailLines(j).SerialBatch
                                typInvoiceLine.TextField2 = typPurchaseCreditLine.BatchDetailLines(j)._GradeCode
                                ' Use-by and manufacture dates are stored as text formatted with
                                ' the DATE_Short format, not as date values.
                                typInvoiceLine.TextField3 = typConnection.mlpProcessor.FormatDate(typPurchaseCreditLine.BatchDetailLines(j).UseByDate, "DATE_Short")
                                typInvoiceLine.TextField4 = typConnection.mlpProcessor.FormatDate(typPurchaseCreditLine.BatchDetailLines(j).MfgDate, "DATE_Short")
                                InvoiceHeader.InvoiceLines(iIndex).InvoiceSublines(iLen) = typInvoiceLine
                            End If
                        Next
                    End If
                Next

                'Extra charges
                Dim typExtraCharged As cls_PurchaseCreditExtraCharges
                For j As Integer = 0 To .PurchaseCreditExtraCharges.Length - 1
                    typExtraCharged = .PurchaseCreditExtraCharges(j)

                    ' Only non-zero charges become lines, and they are appended after all product
                    ' lines.
                    If typExtraCharged.ChargeTotal <> 0 Then
                        iIndex = InvoiceHeader.InvoiceLines.Length
                        ReDim Preserve InvoiceHeader.InvoiceLines(iIndex)
                        InvoiceHeader.InvoiceLines(iIndex) = New cls_FMS_InvoiceLines
                        ' An explicit empty subline array lets CreateInvoice's subline loop run
                        ' zero times for charge lines.
                        InvoiceHeader.InvoiceLines(iIndex).InvoiceSublines = New cls_FMS_InvoiceSublines() {}
                        InvoiceHeader.InvoiceLines(iIndex).TextField4 = _sExtraCharge
                        InvoiceHeader.InvoiceLines(iIndex).TextField2 = typExtraCharged._ChargeDesc
                        ' NumField1 holds the charge including tax, while NumField3 and NumField5
                        ' hold it without tax. For example, ChargeTotal 10 and Tax 1.5 give
                        ' NumField1 = 11.5, NumField2 = 1.5, NumField3 = 10, NumField5 = 10, with
                        ' quantities of 1.
                        InvoiceHeader.InvoiceLines(iIndex).NumField1 = typExtraCharged.ChargeTotal + typExtraCharged.Tax
                        InvoiceHeader.InvoiceLines(iIndex).NumField2 = typExtraCharged.Tax
                        InvoiceHeader.InvoiceLines(iIndex).NumField3 = typExtraCharged.ChargeTotal
                        InvoiceHeader.InvoiceLines(iIndex).NumField4 = 1
                        InvoiceHeader.InvoiceLines(iIndex).NumField5 = typExtraCharged.ChargeTotal
                        InvoiceHeader.InvoiceLines(iIndex).NumField7 = 1
                        InvoiceHeader.InvoiceLines(iIndex).NumField8 = typExtraCharged.ChargeTaxID

                    End If
                Next

            End With

            Return InvoiceHeader

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

End Class
