' Converts a posted service invoice into a tax invoice by writing two new invoices and marking the
' original as converted. ConvertServiceInvoiceToTaxInvoice loads and checks the service invoice
' and sets the shared fields (auto-numbering flag, GL tax account and location pairs, document
' reference type). It then builds a reversing credit note with GetCreditNotes and a tax invoice
' copy with GetTaxInvoice. Both new invoices are inserted and updated inside one transaction, and
' UpdateConvertedFlag then flags the original. The shared fields must be set before either builder
' runs, because both builders and their distribution helpers read them.
Imports System.Reflection
Imports DBConnector

Public Class clsCreditor_ServiceInvoiceConversion

    ''' <summary>
    ''' Created on the first conversion and, being Shared, reused by every later call in the
    ''' process.
    ''' </summary>
    Private Shared _typDefaultCreditorValueVar As clsDefaultValueVar
    Private Shared _typDefaultCreditorInvoice As clsDefaultValueVar

    ''' <summary>
    ''' Recomputed at the start of each conversion from AUTO_CREDITORINVOICENO. GetCreditNotes,
    ''' GetTaxInvoice and UpdateConvertedFlag read it to decide whether invoice numbers get a
    ''' leading "*".
    ''' </summary>
    Private Shared _bAutoInvoice As Boolean

    ''' <summary>
    ''' GL account and location pair that marks a service invoice's tax line. A value of 0 means not
    ''' yet loaded, which makes GetTaxInvoiceDistributions call SetVariables.
    ''' </summary>
    Private Shared _lServiceInvoice_GL_TaxAccount As Long = 0
    Private Shared _lServiceInvoice_GL_Location As Long = 0

    ''' <summary>
    ''' GL account and location pair that replaces the service tax pair on the tax invoice's
    ''' distributions.
    ''' </summary>
    Private Shared _lTaxInvoice_GL_TaxAccount As Long = 0
    Private Shared _lTaxInvoice_GL_Location As Long = 0

    ''' <summary>
    ''' ManualInvoice type ID, stamped as DocReferenceTypeID on both the credit note and the tax
    ''' invoice.
    ''' </summary>
    Private Shared _lDocReferenceTypeID_TaxInvoice As Long = 0

    Private Shared Function SetVariables(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            '========================================================================================================================================================
            ' Definition: Sets table variables.
            ' Precondition: None.
            ' Postcondition: None.
            ' Parameters: None.
            ' Returns: Returns True if successful. Otherwise, returns False.
            '========================================================================================================================================================
            gcsiClient.GeneralLedger.SetCreditorService_GLDetails(_lServiceInvoice_GL_TaxAccount, _lServiceInvoice_GL_Location)

            gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(_lTaxInvoice_GL_TaxAccount, _lTaxInvoice_GL_Location)

            ' The four values are checked only after both lookups have run. The first one under 1
            ' shows its own message and returns False, so an unconfigured GL account or location
            ' stops the conversion before anything is written.
            If _lServiceInvoice_GL_TaxAccount < 1 Then
                typConnection.chlHandler.MLMsg_Handler("ServiceTaxAccount_1", MsgBoxStyle.Exclamation)
                Exit Function
            End If
            If _lServiceInvoice_GL_Location < 1 Then
                typConnection.chlHandler.MLMsg_Handler("ServiceTaxAccount_2", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            If _lTaxInvoice_GL_TaxAccount < 1 Then
                typConnection.chlHandler.MLMsg_Handler("TaxAccount_1", MsgBoxStyle.Exclamation)
                Exit Function
            End If
            If _lTaxInvoice_GL_Location < 1 Then
                typConnection.chlHandler.MLMsg_Handler("TaxAccount_2", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            ' Val turns a non-numeric result into 0, which the next check rejects with a message.
            _lDocReferenceTypeID_TaxInvoice = Val(clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.ManualInvoice, Manageparameters.ReturnTypes.ID, typConnection).ToString)

            If _lDocReferenceTypeID_TaxInvoice < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_4", MsgBoxStyle.Exclamation)
                Exit Function
            End If
            bReturnValue = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue

    End Function

    ''' <summary>
    ''' Returns the distribution lines for the credit note, with every amount's sign flipped so the
    ''' note reverses the service invoice. On error it returns an empty array.
    ''' </summary>
    Private Shared Function GetCreditNotesDistributions(ByVal typInvoiceDistributions As cls_FMS_CreditorInvoiceDist(), ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceDist()

        Dim typReturnValue(-1) As cls_FMS_CreditorInvoiceDist

        Try

            ' Array.Clone creates a new array holding the same elements, so the loop below works
            ' on that array rather than on the input array's slots.
            Dim typServiceInvoiceDistributions() As cls_FMS_CreditorInvoiceDist = CType(typInvoiceDistributions.Clone, cls_FMS_CreditorInvoiceDist())
            For i As Integer = 0 To typServiceInvoiceDistributions.Count - 1
                With typServiceInvoiceDistributions(i)
                    ' A line of 110 becomes -110, so each GL line of the credit note offsets the
                    ' matching service invoice line.
                    .Amount *= -1
                    ' Clearing both IDs detaches the lines from the service invoice's stored rows,
                    ' so they are inserted as new rows under the credit note.
                    .ID = 0
                    .CreditorInvoiceID = 0
                End With
            Next

            typReturnValue = typServiceInvoiceDistributions

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnValue

    End Function

    ''' <summary>
    ''' Builds the credit note that reverses the service invoice. On an exception it returns
    ''' Nothing, which the caller checks before starting a transaction.
    ''' </summary>
    Private Shared Function GetCreditNotes(ByVal typInvoice As cls_FMS_CreditorInvoice, ByVal dteCreditNotesDate As DateTime, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoice

        Dim typReturnValue As New cls_FMS_CreditorInvoice
        Try

            Dim typServiceInvoice As New cls_FMS_CreditorInvoice
            typServiceInvoice = typInvoice.Clone(typConnection)

            With typServiceInvoice
                ._AutoInvoiceNo = _bAutoInvoice
                .AdjustNoteFlag = eCreditorInvoiceRecType.ServiceAdjustment
                ' With manual numbering, an invoice "INV100" yields a credit note "*INV100". The
                ' tax invoice keeps "INV100", and UpdateConvertedFlag later renames the service
                ' invoice to "*INV100" too.
                If _bAutoInvoice = False Then
                    .InvoiceNo = "*" & .InvoiceNo
                End If
                ' Taken from the clone, whose ID is the service invoice's, so the credit note
                ' points at the invoice it reverses.
                .AdjustNoteInvoiceID = .ID
                .InvoiceDate = dteCreditNotesDate
                .DueDate = dteCreditNotesDate
                .DocReferenceID = 0
                .DocReferenceTypeID = _lDocReferenceTypeID_TaxInvoice
                ' All header amounts are negated together. For example, gross 110 with tax 10
                ' becomes -110 and -10, keeping gross, tax and nett consistent with the negated
                ' distribution lines.
                .GrossAmount *= -1
                .TaxAmount *= -1
                .Discount *= -1
                .NettAmount *= -1
                .BasGSTFreeAmount *= -1
                ' Reference, document and purchase order links stay on the tax invoice only and
                ' are cleared from the credit note.
                .Reference = ""
                .InvoiceDoc = ""
                .Notes = ""
                .PurchaseOrderID = 0

                .EnteredDate = Now()
                .EnteredByID = typConnection.chlHandler.UserID
                .LastUpdatedByID = typConnection.chlHandler.UserID

                ' The note starts as Entered and not updated; the caller runs UpdateInvoice on it
                ' straight after inserting it.
                .StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)
                .InvoiceDistributions = GetCreditNotesDistributions(.InvoiceDistributions, typConnection)

                .InvoiceUpdated = YesNoType.No


            End With

            typReturnValue = typServiceInvoice

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typReturnValue = Nothing
        End Try

        Return typReturnValue

    End Function

    ''' <summary>
    ''' Builds the tax invoice as a copy of the service invoice with positive amounts, the original
    ''' number, reference and notes. Only its dates, type and tax distribution change. On an
    ''' exception it returns a blank new invoice rather than Nothing, so the caller detects failure
    ''' by its empty distributions.
    ''' </summary>
    Private Shared Function GetTaxInvoice(ByVal typServiceInvoice As cls_FMS_CreditorInvoice, ByVal dteTaxInvoiceDate As DateTime, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoice

        Dim typReturnValue As New cls_FMS_CreditorInvoice
        Try

            Dim typTaxInvoice As New cls_FMS_CreditorInvoice
            typTaxInvoice = typServiceInvoice.Clone(typConnection)

            With typTaxInvoice
                .AdjustNoteFlag = eCreditorInvoiceRecType.Invoice
                ._AutoInvoiceNo = _bAutoInvoice
                .InvoiceDate = dteTaxInvoiceDate
                .DueDate = dteTaxInvoiceDate
                .DocReferenceTypeID = _lDocReferenceTypeID_TaxInvoice
                .InvoiceUpdated = YesNoType.No

                .EnteredDate = Now()
                .EnteredByID = typConnection.chlHandler.UserID
                .LastUpdatedByID = typConnection.chlHandler.UserID

                .StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)
                ' A failed distribution remap returns a zero-length array, which the caller's
                ' Length = 0 check turns into an early exit.
                .InvoiceDistributions = GetTaxInvoiceDistributions(.InvoiceDistributions, typConnection)

            End With

            typReturnValue = typTaxInvoice

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnValue

    End Function

    Private Shared Function GetTaxInvoiceLines(ByVal typServiceInvoiceLines() As cls_FMS_InvoiceLines, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceLines()

        Dim typReturnValue(-1) As cls_FMS_InvoiceLines
        Try

            Dim typTaxInvoiceLines() As cls_FMS_InvoiceLines = CType(typServiceInvoiceLines.Clone, cls_FMS_InvoiceLines())

            For i As Integer = 0 To typTaxInvoiceLines.Count - 1
                With typTaxInvoiceLines(i)

                    .NumField1 = 0
                    .DateField1 = Nothing
                    .DateField2 = Nothing
                    .InvoiceHeaderID = 0
                    .Notes = ""
                    For n As Integer = 0 To .InvoiceSublines.Count - 1
                        With .InvoiceSublines(n)

                        End With
                    Next
                End With
            Next

            typReturnValue = typTaxInvoiceLines

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnValue

    End Function

    ''' <summary>
    ''' Copies the service invoice distributions and moves the service tax line onto the tax invoice
    ''' GL account and location. It returns an empty array if the GL settings cannot be loaded, if
    ''' no line matches, or on error.
    ''' </summary>
    Private Shared Function GetTaxInvoiceDistributions(ByVal typServiceInvoiceDistributions() As cls_FMS_CreditorInvoiceDist, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceDist()

        Dim typReturnValue(-1) As cls_FMS_CreditorInvoiceDist
        Try

            Dim typTaxInvoiceDistributions() As cls_FMS_CreditorInvoiceDist = CType(typServiceInvoiceDistributions.Clone, cls_FMS_CreditorInvoiceDist())

            ' Loads the GL settings when they are missing, so this helper also works if called
            ' before ConvertServiceInvoiceToTaxInvoice has run SetVariables.
            If _lServiceInvoice_GL_TaxAccount < 1 OrElse _lTaxInvoice_GL_TaxAccount < 1 Then
                If SetVariables(typConnection) = False Then
                    Return typReturnValue
                End If
            End If


            Dim bGL_AllocateAccount_Selected As Boolean = False
            For i As Integer = 0 To typTaxInvoiceDistributions.Count - 1
                With typTaxInvoiceDistributions(i)

                    ' Both account and location must match. For example, with service pair 410/3
                    ' and tax pair 220/3, a line on 410/3 becomes 220/3, while a line on 410/5 is
                    ' left unchanged.
                    If .GL_AccountID = _lServiceInvoice_GL_TaxAccount AndAlso .GL_LocationID = _lServiceInvoice_GL_Location Then
                        .GL_AccountID = _lTaxInvoice_GL_TaxAccount
                        .GL_LocationID = _lTaxInvoice_GL_Location
                        bGL_AllocateAccount_Selected = True

                    End If
                    .ID = 0
                    .CreditorInvoiceID = 0
                End With

            Next

            ' With no service tax line among the distributions there is nothing to convert, so no
            ' distributions are returned and the conversion stops.
            If Not bGL_AllocateAccount_Selected Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_2", MsgBoxStyle.Critical)
                Return typReturnValue
            End If

            typReturnValue = typTaxInvoiceDistributions

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnValue

    End Function

    Public Shared Function ConvertServiceInvoiceToTaxInvoice(ByVal lInvoiceID As Long, dteTaxInvoiceDate As DateTime, ByRef lTaxInvoiceID As Long, bInGlobalTransaction As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Dim bCommitTransaction As Boolean = False
        Try
            '========================================================================================================================================================
            ' Definition: Converts Service Invoice To Tax Invoice.
            ' Precondition: None.
            ' Postcondition: None.
            ' Parameters: 
            '             lInvoiceID								[Long] [Input] 	
            '             dteTaxInvoiceDate							[DateTime] [Input] 	
            '             lTaxInvoiceID								[Long] [ReturnValue] 	
            '             bInGlobalTransaction						[Boolean] [Input] 	
            '             typConnection							[clsConnectionVars] [Input] 	
            ' Returns: Returns True if successful. Otherwise, returns False.
            '========================================================================================================================================================

            If _typDefaultCreditorValueVar Is Nothing Then
                _typDefaultCreditorValueVar = New clsDefaultValueVar(typConnection, "CREDITOR")
            End If

            ' Only when the creditor default forbids closed-period postings is the tax invoice
            ' date checked. A closed period returns False before any invoice is loaded.
            If _typDefaultCreditorValueVar.GetValue_DefaultValue("CREDITOR_DISALLOW_TRANSACTION_TO_CLOSED_PERIODS") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, Manageparameters.ReturnTypes.ID) Then
                If clsGL_ValidatePeriod.IsClosePeriod(dteTaxInvoiceDate, eGLPeriodStatusField.CreditorsInvoicesStatus, "Tax Invoice Date", typConnection, False) Then
                    Exit Function
                End If
            End If

            Dim bBeginTransaction As Boolean
            Dim typServiceInvoice As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lInvoiceID, typConnection, True, True)

            ' An ID under 1 means no invoice was found for lInvoiceID.
            If typServiceInvoice.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_1", MsgBoxStyle.Critical)
                Exit Function
            End If

            ' The invoice must be a service invoice, must not already be converted (FlagField3 is
            ' set by UpdateConvertedFlag) and must already be updated. Each failure has its own
            ' message and returns False.
            If typServiceInvoice.AdjustNoteFlag <> eCreditorInvoiceRecType.ServiceInvoice Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_2", MsgBoxStyle.Critical)
                Exit Function
            End If
            If typServiceInvoice.FlagField3 = YesNoType.Yes Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_3", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            If typServiceInvoice.InvoiceUpdated = YesNoType.No Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_5", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            If _typDefaultCreditorInvoice Is Nothing Then
                _typDefaultCreditorInvoice = New clsDefaultValueVar(typConnection, "CREDITOR_INVOICE")
            End If
            ' Set before SetVariables and the builders, because GetCreditNotes and GetTaxInvoice
            ' copy it into _AutoInvoiceNo and use it for the "*" prefix.
            _bAutoInvoice = CInt(Val(_typDefaultCreditorInvoice.GetValue("AUTO_CREDITORINVOICENO", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, Manageparameters.ReturnTypes.ID)

            If SetVariables(typConnection) = False Then
                Exit Function
            End If


            Dim typClsCreditorInvoiceUpdate As New clsCreditorInvoiceUpdate(typConnection)
            Dim typClsCreditorInvoiceUpdateVariables As New clsCreditorInvoiceUpdate_Variables(typConnection)

            '-- Validate Variables of Invoice
            If Not clsCreditorInvoiceUpdate.ValidateVariables(typClsCreditorInvoiceUpdateVariables, typConnection) Then
                Exit Function
            End If

            ' Both invoices are built before any transaction starts, so a failure in either exits
            ' with nothing written to the database.
            Dim typNewTaxInvoice_CreditNotes As cls_FMS_CreditorInvoice = GetCreditNotes(typServiceInvoice, dteTaxInvoiceDate, typConnection)
            Dim typNewTaxInvoice As cls_FMS_CreditorInvoice = GetTaxInvoice(typServiceInvoice, dteTaxInvoiceDate, typConnection)

            If typNewTaxInvoice_CreditNotes Is Nothing Then
                Exit Function
            End If
            If typNewTaxInvoice.InvoiceDistributions Is Nothing OrElse typNewTaxInvoice.InvoiceDistributions.Length = 0 Then
                Exit Function
            End If

            ' Inside a caller's transaction, this method neither begins, commits nor rolls back,
            ' and a False result leaves the rollback to the caller. bCommitTransaction is True
            ' only while this method owns an open transaction.
            If bInGlobalTransaction Then
                bBeginTransaction = True
            Else
                'Start transaction
                bBeginTransaction = typConnection.dbcConnector.BeginTransaction
                bCommitTransaction = bBeginTransaction
            End If

            ' Each step runs only if every earlier step succeeded: insert then update the credit
            ' note, insert then update the tax invoice, then flag the original. The first failure
            ' skips the rest.
            If bBeginTransaction Then
                bBeginTransaction = clsCreditorInvoice.InsertFMS_CreditorInvoice(typNewTaxInvoice_CreditNotes, typConnection, True)
            End If

            If bBeginTransaction Then
                bBeginTransaction = typClsCreditorInvoiceUpdate.UpdateInvoice(typClsCreditorInvoiceUpdateVariables, typNewTaxInvoice_CreditNotes.ID, True, typConnection, Nothing, False)
            End If

            If bBeginTransaction Then
                bBeginTransaction = clsCreditorInvoice.InsertFMS_CreditorInvoice(typNewTaxInvoice, typConnection, True)
            End If

            If bBeginTransaction Then
                bBeginTransaction = typClsCreditorInvoiceUpdate.UpdateInvoice(typClsCreditorInvoiceUpdateVariables, typNewTaxInvoice.ID, True, typConnection, Nothing, False)
            End If

            If bBeginTransaction Then
                ' Set before UpdateConvertedFlag runs, so lTaxInvoiceID can hold the new ID even
                ' when the method then returns False.
                lTaxInvoiceID = typNewTaxInvoice.ID
            End If

            If bBeginTransaction Then
                bBeginTransaction = UpdateConvertedFlag(typServiceInvoice, typConnection)
            End If

            If bInGlobalTransaction = False Then

                If bBeginTransaction Then
                    bBeginTransaction = typConnection.dbcConnector.CommitTransaction
                End If

                If bBeginTransaction Then
                    ' Cleared once the commit or rollback has happened, so the Catch block never
                    ' rolls back a transaction that is already closed.
                    bCommitTransaction = False
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                    bCommitTransaction = False
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            bReturnValue = bBeginTransaction

        Catch ex As Exception
            ' Rolls back only a transaction this method began and has not yet closed; a caller's
            ' global transaction is left alone.
            If bCommitTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Marks the service invoice as converted by setting FlagField3 to Yes. With manual numbering
    ''' it also renames the invoice with a leading "*". The statement runs through ExecTransaction
    ''' inside the conversion's transaction, and the Yes flag is what makes
    ''' ConvertServiceInvoiceToTaxInvoice refuse a second conversion.
    ''' </summary>
    Private Shared Function UpdateConvertedFlag(ByVal typServiceInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False

        Dim sSQL As String = ""

        Try

            With typServiceInvoice
                .FlagField3 = YesNoType.Yes
                sSQL = " UPDATE [FMS_CreditorInvoice] "
                sSQL += " SET "
                ' FlagField3 is concatenated as the numeric value of YesNoType.Yes, while
                ' InvoiceNo is passed through Str2SQL because it is text.
                sSQL &= "  [FlagField3] = " & .FlagField3
                If _bAutoInvoice = False Then
                    sSQL &= ", [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL("*" & .InvoiceNo)
                End If

                sSQL &= " WHERE [ID] = " & .ID
            End With

            'execute
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                bReturnValue = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

End Class
