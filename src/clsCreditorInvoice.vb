' Reads, writes, cancels and flags creditor invoice rows in FMS_CreditorInvoice by building SQL
' text and running it through the connector held on the clsConnectionVars argument. Reads go from
' GetFMS_CreditorInvoice through GetSQL_FMS_CreditorInvoice and Populate_FMS_CreditorInvoice, then
' attach the creditor, optionally the sender/receiver, and optionally distributions and
' containers. Insert and update save the invoice row and then its dependent rows (distributions,
' containers, purchase order and purchase credit links, invoice-PO rows) in one transaction,
' opening it only when the caller has not. Failures are reported through chlHandler.Err_Handler
' instead of being thrown, and the SQL builders return an EXEC LogCriticalError statement in place
' of their normal text. Instances serve only the iGetDetails lookup, whose AdjustNoteFlag filter
' is chosen by the constructor flag.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' Every member except the constructor, the iGetDetails lookup and Dispose is Shared, so most
''' callers use the class without creating an instance.
''' </summary>
Public Class clsCreditorInvoice
    Implements iGetDetails, IDisposable

    ''' <summary>
    ''' Parameter ID of the creditor invoice document reference type, used to find this invoice's
    ''' FMS_CreditorTransaction rows. It is Shared, so one value serves every call and every
    ''' connection in the process; 0 means it has not been looked up yet.
    ''' </summary>
    Private Shared _lDocTypeID As Long
    ''' <summary>
    ''' Chosen in the constructor. When True the iGetDetails lookup matches only rows whose
    ''' AdjustNoteFlag equals YesNoType.No; when False only rows whose AdjustNoteFlag equals
    ''' YesNoType.Yes.
    ''' </summary>
    Private _bInvoiceOnly As Boolean
    ''' <summary>
    ''' Set by Dispose(Boolean) so that its body runs only once per instance.
    ''' </summary>
    Private disposedValue As Boolean = False
    ''' <summary>
    ''' Only stores the lookup flag. The connection is used for error reporting and is not kept, so
    ''' the instance holds no connection state of its own.
    ''' </summary>
    Public Sub New(ByVal bInvoiceOnly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            _bInvoiceOnly = bInvoiceOnly
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Copies row lRow (default 0) of the first table into a new cls_FMS_CreditorInvoice, reading
    ''' each column by name. The dataset must therefore come from a query that selects every column
    ''' read here, such as GetSQL_FMS_CreditorInvoice. On an empty dataset the new object is
    ''' returned with its default values. On a connector error, or when a conversion throws, the
    ''' error is reported and the object is returned as filled so far. Callers always get an object
    ''' back, whether the read worked or not.
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorInvoice(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoice

        Dim typFMS_CreditorInvoice As New cls_FMS_CreditorInvoice
        Try
            ' DatasetIsEmpty returns one of three states: True (no rows), False (rows present) or
            ' Error (the query failed). The Case Else branch handles the error state.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'No records founded
                Case TrueFalseErrorType.False
                    ' An lRow at or beyond the row count throws here. The Catch below reports it
                    ' and returns the blank object.
                    With dtsDataset.Tables(0).Rows.Item(lRow)
                        ' CLng, CDbl and CInt throw on a DBNull value, so every numeric and flag
                        ' column read this way must be non-null in the database. A null one stops
                        ' the copy at that field.
                        typFMS_CreditorInvoice.ID = CLng(.Item("ID"))
                        typFMS_CreditorInvoice.InvoiceNo = .Item("InvoiceNo").ToString
                        typFMS_CreditorInvoice.InvoiceRef = .Item("InvoiceRef").ToString
                        typFMS_CreditorInvoice.AdjustNoteFlag = CInt(.Item("AdjustNoteFlag"))
                        typFMS_CreditorInvoice.AdjustNoteInvoiceID = CLng(.Item("AdjustNoteInvoiceID"))
                        typFMS_CreditorInvoice.CreditorID = CLng(.Item("CreditorID"))
                        typFMS_CreditorInvoice.BasCategoryID = CLng(.Item("BasCategoryID"))
                        typFMS_CreditorInvoice.DocReferenceID = CLng(.Item("DocReferenceID"))
                        typFMS_CreditorInvoice.DocReferenceTypeID = CLng(.Item("DocReferenceTypeID"))
                        typFMS_CreditorInvoice.GrossAmount = CDbl(.Item("GrossAmount"))
                        typFMS_CreditorInvoice.TaxAmount = CDbl(.Item("TaxAmount"))
                        typFMS_CreditorInvoice.Discount = CDbl(.Item("Discount"))
                        typFMS_CreditorInvoice.NettAmount = CDbl(.Item("NettAmount"))
                        typFMS_CreditorInvoice.BasGSTFreeAmount = CDbl(.Item("BasGSTFreeAmount"))
                        typFMS_CreditorInvoice.Notes = .Item("Notes").ToString
                        typFMS_CreditorInvoice.InvoiceDoc = .Item("InvoiceDoc").ToString
                        typFMS_CreditorInvoice.Reference = .Item("Reference").ToString
                        ' Only the date columns are checked for DBNull. A null date leaves the
                        ' property at whatever default cls_FMS_CreditorInvoice gives it.
                        If Not IsDBNull(.Item("InvoiceDate")) Then
                            typFMS_CreditorInvoice.InvoiceDate = CDate(.Item("InvoiceDate"))
                        End If
                        If Not IsDBNull(.Item("DueDate")) Then
                            typFMS_CreditorInvoice.DueDate = CDate(.Item("DueDate"))
                        End If
                        typFMS_CreditorInvoice.NumField1 = CDbl(.Item("NumField1"))
                        typFMS_CreditorInvoice.NumField2 = CDbl(.Item("NumField2"))
                        typFMS_CreditorInvoice.TextField1 = .Item("TextField1").ToString
                        typFMS_CreditorInvoice.TextField2 = .Item("TextField2").ToString
                        typFMS_CreditorInvoice.FlagField1 = CInt(.Item("FlagField1"))
                        typFMS_CreditorInvoice.FlagField2 = CInt(.Item("FlagField2"))
                        typFMS_CreditorInvoice.FlagField3 = CInt(.Item("FlagField3"))
                        typFMS_CreditorInvoice.InvoiceUpdated = CInt(.Item("InvoiceUpdated"))
                        typFMS_CreditorInvoice.IsDistributed = CInt(.Item("IsDistributed"))
                        typFMS_CreditorInvoice.StatusID = CLng(.Item("StatusID"))
                        typFMS_CreditorInvoice.GLPeriodID = CLng(.Item("GLPeriodID"))
                        typFMS_CreditorInvoice.RecipientCreated = CInt(.Item("RecipientCreated"))
                        typFMS_CreditorInvoice.ReconciliatedFlag = CInt(.Item("ReconciliatedFlag"))
                        typFMS_CreditorInvoice.PurchaseOrderID = CLng(.Item("PurchaseOrderID"))
                        ' Assigned without an explicit conversion, so how a value or a DBNull
                        ' lands depends on the declared type of the property.
                        typFMS_CreditorInvoice.PurchaseOrderNo_FreeText = .Item("PurchaseOrderNo_FreeText")
                        typFMS_CreditorInvoice.PurchaseCreditID = .Item("PurchaseCreditID")
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typFMS_CreditorInvoice.EnteredDate = CDate(.Item("EnteredDate"))
                        End If
                        typFMS_CreditorInvoice.EnteredByID = CLng(.Item("EnteredByID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typFMS_CreditorInvoice.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typFMS_CreditorInvoice.LastUpdatedByID = CLng(.Item("LastUpdatedByID"))
                        typFMS_CreditorInvoice.SenderReceiverID = CLng(.Item("SenderReceiverID"))
                        typFMS_CreditorInvoice.DoNotBackCalcTax = CInt(.Item("DoNotBackCalcTax"))
                        typFMS_CreditorInvoice.InvoicePrinted = CLng(.Item("InvoicePrinted"))
                        typFMS_CreditorInvoice.DoNotApplyTax = CInt(.Item("DoNotApplyTax"))
                        typFMS_CreditorInvoice.PaymentApprovedFlag = CInt(.Item("PaymentApprovedFlag"))
                        typFMS_CreditorInvoice.ApprovedbyID = CLng(.Item("ApprovedByID"))
                        If Not IsDBNull(.Item("WhenApproved")) Then
                            typFMS_CreditorInvoice.WhenApproved = CDate(.Item("WhenApproved"))
                        End If
                        typFMS_CreditorInvoice.IsNegativeGSTFree = CInt(.Item("IsNegativeGSTFree"))
                        typFMS_CreditorInvoice.PaymentHoldID = CLng(.Item("PaymentHoldID"))
                        typFMS_CreditorInvoice.CurrencyID = CLng(.Item("CurrencyID"))
                        typFMS_CreditorInvoice.ExchangeRate = CDbl(.Item("ExchangeRate"))
                    End With
                ' Reached when DatasetIsEmpty reports Error. The connector's stored exception is
                ' passed on for reporting.
                Case Else
                    typConnection.chlHandler.Err_Handler(Reflection. _
                      MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The same object is returned on success, on an empty result and on failure. The ID and
        ' other fields are the only way a caller can tell these cases apart.
        Return typFMS_CreditorInvoice
    End Function
    ''' <summary>
    ''' Loads the creditor whose ID is in typCreditorInvoice.CreditorID, fills its postal and
    ''' operational addresses from their address IDs, and attaches it as _Creditor. CreditorID must
    ''' already be set, which is why GetFMS_CreditorInvoice calls this only after populating the
    ''' invoice. A CreditorID of 0 still runs the query; the result then depends on
    ''' clsCreditor.Populate_Creditor.
    ''' </summary>
    Public Shared Sub PopulateCreditor(ByVal typCreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars)
        Try
            Dim typCreditor As cls_Creditor
            Dim sSql As String = ""

            ' The numeric ID is concatenated into the WHERE clause that GetSQL_Creditor appends to
            ' its SELECT.
            sSql = clsCreditor.GetSQL_Creditor(" WHERE ID = " & typCreditorInvoice.CreditorID, typConnection)
            ' Row index 0 is read, so only the first creditor with this ID is used.
            typCreditor = clsCreditor.Populate_Creditor(typConnection.dbcConnector.GetDataSet(sSql), typConnection, 0)
            ' Each address is filled from its own ID on the creditor, so both address IDs must be
            ' populated by Populate_Creditor before these calls.
            clsAddress.GetAddress(typConnection, typCreditor.PostalAddressID, typCreditor.PostalAddress)
            clsAddress.GetAddress(typConnection, typCreditor.OperationalAddressID, typCreditor.OperationalAddress)
            ' Attached only after both addresses are filled. If any earlier step throws, _Creditor
            ' keeps its previous value.
            typCreditorInvoice._Creditor = typCreditor
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Attaches the sender/receiver record named by SenderReceiverID. An ID of 0 returns at once
    ''' and leaves _SenderReceiver untouched. Called from GetFMS_CreditorInvoice only when its
    ''' bGetSenderReceiver argument is True.
    ''' </summary>
    Public Shared Sub PopulateSenderReceiver(ByVal typCreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars)
        Try
            If typCreditorInvoice.SenderReceiverID = 0 Then
                Exit Sub
            End If
            Dim typSenderReceiver As cls_SenderReceiver

            typSenderReceiver = clsSenderReceiver.GetSenderReceiver(typCreditorInvoice.SenderReceiverID, typConnection)
            typCreditorInvoice._SenderReceiver = typSenderReceiver
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Saves an existing invoice and its dependent rows. The running result is kept in the function
    ''' name, and most later steps run only while it is still True. With bWithinTransaction False
    ''' this method begins the transaction, commits on success, and on a False result rolls back and
    ''' reports. With it True, commit and rollback on a False result are left to the caller.
    ''' bSkipPOUpdates suppresses the single-PO relinking and the invoice-PO row rewrite, but not
    ''' the purchase credit link.
    ''' </summary>
    Public Shared Function UpdateFMS_CreditorInvoice(ByVal typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False, Optional bSkipPOUpdates As Boolean = False) As Boolean

        UpdateFMS_CreditorInvoice = False

        Try

            Dim sSql As String
            sSql = ""

            ' Every ExecTransaction call below relies on a transaction already being open on the
            ' connector, either this one or the caller's.
            If Not bWithinTransaction Then
                typConnection.dbcConnector.BeginTransaction()
            End If



            ' A full-row UPDATE by ID built from the object's current field values.
            sSql = GetSQL_Update_FMS_CreditorInvoice(typFMS_CreditorInvoice, typConnection)

            UpdateFMS_CreditorInvoice = typConnection.dbcConnector.ExecTransaction(sSql)

            ' Distributions are re-saved only while the invoice is not yet flagged as updated.
            ' Once InvoiceUpdated is Yes, the stored distributions are left as they are and the
            ' due date is pushed to the creditor transaction instead.
            If UpdateFMS_CreditorInvoice And typFMS_CreditorInvoice.InvoiceUpdated = YesNoType.No Then
                ' save Invoice Distributions
                UpdateFMS_CreditorInvoice = clsCreditorInvoiceDistribution.SaveInvoiceDistributions(typFMS_CreditorInvoice, typConnection)
            End If

            ' save Invoice Containers
            If UpdateFMS_CreditorInvoice Then UpdateFMS_CreditorInvoice = clsCreditorInvoiceContainer.SaveCreditorInvoiceContainers(typFMS_CreditorInvoice, typConnection)

            ' For an updated invoice, DueDate is the one value copied onto its existing
            ' FMS_CreditorTransaction rows, so a due-date edit reaches the transactions without
            ' reposting them.
            If typFMS_CreditorInvoice.InvoiceUpdated = YesNoType.Yes And UpdateFMS_CreditorInvoice = True Then

                ' update transaction due date if it has been updated
                If _lDocTypeID = 0 Then
                    ' Looked up only on the first call that reaches here in the process. The
                    ' parameter is found in the DOCUMENT_REF_TYPE group by matching NumField1 to
                    ' the creditor invoice enum value.
                    _lDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, eDocumentReferenceType.Creditor_Invoice)
                End If
                ' Only rows whose DocumentReferenceID is this invoice's ID and whose
                ' DocumentTypeID is the cached creditor invoice type are changed, so transactions
                ' of other document types that share the same numeric ID are left alone.
                sSql = "UPDATE FMS_CreditorTransaction "
                sSql = sSql & " SET DueDate = " & typConnection.dbcConnector.Date2SQL(typFMS_CreditorInvoice.DueDate)
                sSql = sSql & " WHERE DocumentReferenceID = " & typFMS_CreditorInvoice.ID
                sSql = sSql & " AND DocumentTypeID = " & _lDocTypeID

                UpdateFMS_CreditorInvoice = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            'Remove Invoice ID from any exiting PO  in case PO changed
            If UpdateFMS_CreditorInvoice And typFMS_CreditorInvoice.PurchaseOrderID > 0 And bSkipPOUpdates = False Then
                ' Passing PurchaseOrderID as lNotThisPOID unlinks every other PO still pointing at
                ' this invoice before the current PO is linked. Example: invoice 55 moved from PO
                ' 7 to PO 9. The remove SQL targets POs with InvoiceID 55 and ID <> 9, so PO 7
                ' goes back to Priced; then PO 9 gets InvoiceID 55 and Invoiced.
                sSql = GetSQL_RemoveInvoiceIDFromPurchaseOrder(typFMS_CreditorInvoice.ID, 0, typConnection, typFMS_CreditorInvoice.PurchaseOrderID)
                UpdateFMS_CreditorInvoice = typConnection.dbcConnector.ExecTransaction(sSql)

                'Set Invoice ID to PO
                sSql = GetSQL_SetInvoiceIDToPurchaseOrder(typFMS_CreditorInvoice.ID, typFMS_CreditorInvoice.PurchaseOrderID, typConnection)
                ' The link statement writes InvoiceID and the Invoiced status on the PO by its ID,
                ' whatever invoice that PO pointed at before.
                UpdateFMS_CreditorInvoice = typConnection.dbcConnector.ExecTransaction(sSql)

            End If

            'Set Invoice ID to PurchaseCredit
            If UpdateFMS_CreditorInvoice And typFMS_CreditorInvoice.PurchaseCreditID > 0 Then
                ' Links the purchase credit to this invoice and marks it Invoiced. No earlier
                ' purchase credit is unlinked in this method.
                sSql = GetSQL_SetInvoiceIDToPurchaseCredit(typFMS_CreditorInvoice.ID, typFMS_CreditorInvoice.PurchaseCreditID, typConnection)
                UpdateFMS_CreditorInvoice = typConnection.dbcConnector.ExecTransaction(sSql)
            End If


            ' Runs when the invoice has PO rows, or when _bInvoicePurchaseOrderChanged is set. The
            ' flag covers a list that has been emptied, so the delete still runs even though
            ' nothing is re-inserted. AndAlso keeps the list from being evaluated once an earlier
            ' step has failed.
            If UpdateFMS_CreditorInvoice And bSkipPOUpdates = False AndAlso (typFMS_CreditorInvoice.InvoicePurchaseOrder.Count > 0 Or typFMS_CreditorInvoice._bInvoicePurchaseOrderChanged = True) Then
                'Remove current pos
                Dim lstInvoicePOIDs As List(Of Long) = typFMS_CreditorInvoice.InvoicePurchaseOrder.Select(Function(x) x.PurchaseOrderID).ToList
                UpdateFMS_CreditorInvoice = clsCreditorInvoicePurchaseOrder.DeleteFMS_CreditorInvoicePurchaseOrders(typFMS_CreditorInvoice.ID, lstInvoicePOIDs, typConnection)

                With typFMS_CreditorInvoice
                    For Each typInvoicePO In .InvoicePurchaseOrder
                        ' Each row is stamped with the invoice ID before insert so it belongs to
                        ' this invoice even if it was built before the invoice had its ID.
                        typInvoicePO.CreditorInvoiceID = .ID
                        UpdateFMS_CreditorInvoice = clsCreditorInvoicePurchaseOrder.InsertFMS_CreditorInvoicePurchaseOrder(typInvoicePO, typConnection, True)
                        ' Stops at the first failed insert so the False result reaches the
                        ' commit/rollback step below.
                        If UpdateFMS_CreditorInvoice = False Then Exit For
                    Next
                End With
            End If

            ' A failed commit also counts as failure, so it too triggers the rollback and the
            ' report.
            If Not bWithinTransaction Then
                If UpdateFMS_CreditorInvoice Then UpdateFMS_CreditorInvoice = typConnection.dbcConnector.CommitTransaction()
                If UpdateFMS_CreditorInvoice = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection. _
                      MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If


        Catch ex As Exception
            ' Any exception is reported, the connector is told to roll back, and False is
            ' returned.
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
            UpdateFMS_CreditorInvoice = False
        End Try

    End Function
    ''' <summary>
    ''' Inserts a new invoice and its dependent rows. The database identity is written into the
    ''' passed object's ID, so the dependent saves and the caller both see the new ID. Transaction
    ''' handling matches UpdateFMS_CreditorInvoice: with bInTransaction False this method begins,
    ''' commits or rolls back. There is no step to unlink earlier POs, since a new invoice cannot
    ''' yet be linked to any.
    ''' </summary>
    Public Shared Function InsertFMS_CreditorInvoice(ByRef typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean

        InsertFMS_CreditorInvoice = False

        Try
            Dim sSql As String
            Dim lIdentity As Long

            sSql = ""

            If Not bInTransaction Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' With _AutoInvoiceNo set, the invoice number is generated inside the same SQL batch.
            ' A T-SQL variable @InvoiceNo is declared and assigned here, then used by the INSERT
            ' text appended below, so this prefix must come before it.
            If typFMS_CreditorInvoice._AutoInvoiceNo Then
                sSql = sSql & " DECLARE @InvoiceNo AS nvarchar(50) "

                ' The number series is chosen by the record type held in AdjustNoteFlag. If
                ' AdjustNoteFlag matches none of the five cases, @InvoiceNo is declared but never
                ' assigned, and the INSERT stores NULL as the invoice number.
                Select Case typFMS_CreditorInvoice.AdjustNoteFlag
                    Case eCreditorInvoiceRecType.Invoice
                        ' GenerateNumber returns SQL text, which is wrapped in parentheses so the
                        ' database computes the next number when the batch runs.
                        sSql = sSql & " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_INVOICE", typConnection) & ")"
                    Case eCreditorInvoiceRecType.AdjustmentNote
                        sSql = sSql & " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_ADJUSTMENT", typConnection) & ")"
                    Case eCreditorInvoiceRecType.ServiceInvoice
                        sSql = sSql & " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_SERVICEINVOICE", typConnection) & ")"
                    Case eCreditorInvoiceRecType.ServiceAdjustment
                        sSql = sSql & " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_SERVICEADJUSTMENT", typConnection) & ")"
                    Case eCreditorInvoiceRecType.Template
                        sSql = sSql & " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_INVOICE_TEMPLATE", typConnection) & ")"
                End Select

            End If

            sSql = sSql & GetSQL_Insert_FMS_CreditorInvoice(typFMS_CreditorInvoice, typConnection)
            ' The DECLARE, the SET and the INSERT run as one batch, so the generated number and
            ' the new row are created together in the transaction.
            InsertFMS_CreditorInvoice = typConnection.dbcConnector.ExecTransaction(sSql)

            If InsertFMS_CreditorInvoice Then

                ' The identity is read from the connector right after the insert, before any other
                ' statement runs on it, so that it belongs to this row.
                lIdentity = typConnection.dbcConnector.Identity
                typFMS_CreditorInvoice.ID = lIdentity

                'save Invoice Distributions
                InsertFMS_CreditorInvoice = clsCreditorInvoiceDistribution.SaveInvoiceDistributions(typFMS_CreditorInvoice, typConnection)
            End If

            ' save Invoice Containers
            If InsertFMS_CreditorInvoice Then InsertFMS_CreditorInvoice = clsCreditorInvoiceContainer.SaveCreditorInvoiceContainers(typFMS_CreditorInvoice, typConnection)

            'Set Invoice ID to PO
            If InsertFMS_CreditorInvoice And typFMS_CreditorInvoice.PurchaseOrderID > 0 Then
                ' Links the chosen PO to the new invoice and sets its financial status to
                ' Invoiced.
                sSql = GetSQL_SetInvoiceIDToPurchaseOrder(typFMS_CreditorInvoice.ID, typFMS_CreditorInvoice.PurchaseOrderID, typConnection)
                InsertFMS_CreditorInvoice = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            'Set Invoice ID to PurchaseCredit
            If InsertFMS_CreditorInvoice And typFMS_CreditorInvoice.PurchaseCreditID > 0 Then
                sSql = GetSQL_SetInvoiceIDToPurchaseCredit(typFMS_CreditorInvoice.ID, typFMS_CreditorInvoice.PurchaseCreditID, typConnection)
                InsertFMS_CreditorInvoice = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            ' AndAlso skips the count check once an earlier step has failed.
            If InsertFMS_CreditorInvoice AndAlso typFMS_CreditorInvoice.InvoicePurchaseOrder.Count > 0 Then
                With typFMS_CreditorInvoice
                    For Each typInvoicePO In .InvoicePurchaseOrder
                        typInvoicePO.CreditorInvoiceID = .ID
                        InsertFMS_CreditorInvoice = clsCreditorInvoicePurchaseOrder.InsertFMS_CreditorInvoicePurchaseOrder(typInvoicePO, typConnection, True)
                        If InsertFMS_CreditorInvoice = False Then Exit For
                    Next
                End With
            End If

            ' Commit only when every step succeeded. A failed commit is treated like any other
            ' failure and rolled back.
            If Not bInTransaction Then
                If InsertFMS_CreditorInvoice Then InsertFMS_CreditorInvoice = typConnection.dbcConnector.CommitTransaction()
                If InsertFMS_CreditorInvoice = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection. _
                      MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Unlike UpdateFMS_CreditorInvoice, the exception path rolls back only a transaction
            ' this method opened itself.
            If bInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            InsertFMS_CreditorInvoice = False
        End Try

    End Function
    ''' <summary>
    ''' Returns two statements joined by a newline. The first flags WMS_StockDistribution rows for
    ''' redistribution when they belong to POs linked to this invoice (DocumentType 10). The second
    ''' sets those POs' InvoiceID to 0 and their FinancialStatusID to the Priced value.
    ''' lPurchaseOrderID &gt; 0 limits both statements to that PO, lNotThisPOID &gt; 0 excludes one
    ''' PO, and with both 0 every PO carrying the invoice ID is affected. Example: (55, 0, conn, 9)
    ''' touches all POs linked to invoice 55 except PO 9.
    ''' </summary>
    Public Shared Function GetSQL_RemoveInvoiceIDFromPurchaseOrder(ByVal lInvoiceID As Long, ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars, Optional lNotThisPOID As Long = 0) As String

        GetSQL_RemoveInvoiceIDFromPurchaseOrder = ""
        Try

            'This also invalidates stock allocations to this PO
            GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & YesNoType.Yes
            GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " FROM PurchaseOrder "
            ' DocumentType 10 is the same value CancelInvoice uses for this join. Both places must
            ' change together.
            GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " INNER JOIN WMS_StockDistribution ON WMS_StockDistribution.DocumentID = PurchaseOrder.ID AND WMS_StockDistribution.DocumentType = " & 10
            GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " WHERE PurchaseOrder.InvoiceID = " & lInvoiceID
            If lPurchaseOrderID > 0 Then GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " AND PurchaseOrder.ID =" & lPurchaseOrderID
            If lNotThisPOID > 0 Then GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " AND PurchaseOrder.ID <> " & lNotThisPOID
            ' The stock flag statement must run before the PO reset, because it finds its POs
            ' through PurchaseOrder.InvoiceID, which the next statement sets to 0.
            GetSQL_RemoveInvoiceIDFromPurchaseOrder &= vbNewLine

            GetSQL_RemoveInvoiceIDFromPurchaseOrder &= "UPDATE PurchaseOrder SET InvoiceID = 0 "
            ' The Priced status ID is read through clsPurchaseOrderFinStatusVar each time this SQL
            ' is built, not stored as a literal.
            GetSQL_RemoveInvoiceIDFromPurchaseOrder &= ", FinancialStatusID = " & clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Priced, typConnection)
            GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " WHERE InvoiceID = " & lInvoiceID
            If lPurchaseOrderID > 0 Then GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " AND ID =" & lPurchaseOrderID
            If lNotThisPOID > 0 Then GetSQL_RemoveInvoiceIDFromPurchaseOrder &= " AND ID <> " & lNotThisPOID

        Catch ex As Exception
            ' On any exception the partial text is discarded and replaced by a call that logs the
            ' method name. The batch the caller executes then logs the failure instead of running
            ' half-built SQL.
            GetSQL_RemoveInvoiceIDFromPurchaseOrder = "EXEC LogCriticalError '" & Reflection. _
              MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Builds a single UPDATE that points one PO, chosen by ID, at the invoice and sets its
    ''' financial status to Invoiced. Any invoice that PO was linked to before is overwritten.
    ''' </summary>
    Public Shared Function GetSQL_SetInvoiceIDToPurchaseOrder(ByVal lInvoiceID As Long, ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_SetInvoiceIDToPurchaseOrder = ""
        Try

            GetSQL_SetInvoiceIDToPurchaseOrder = "UPDATE PurchaseOrder SET InvoiceID =  " & lInvoiceID
            GetSQL_SetInvoiceIDToPurchaseOrder &= ", FinancialStatusID = " & clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Invoiced, typConnection)
            GetSQL_SetInvoiceIDToPurchaseOrder &= " WHERE ID =" & lPurchaseOrderID

        Catch ex As Exception
            GetSQL_SetInvoiceIDToPurchaseOrder = "EXEC LogCriticalError '" & Reflection. _
              MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as the PO link, applied to the PurchaseCredit row chosen by lPurchaseCreditID,
    ''' using the purchase credit Invoiced status.
    ''' </summary>
    Public Shared Function GetSQL_SetInvoiceIDToPurchaseCredit(ByVal lInvoiceID As Long, ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_SetInvoiceIDToPurchaseCredit = ""
        Try

            GetSQL_SetInvoiceIDToPurchaseCredit &= " UPDATE PurchaseCredit "
            GetSQL_SetInvoiceIDToPurchaseCredit &= "   SET InvoiceID =  " & lInvoiceID
            GetSQL_SetInvoiceIDToPurchaseCredit &= " , FinancialStatusID = " & clsPurchaseCreditFinStatusVar.GetValue(ePurchaseCreditFinStatus.Invoiced, typConnection)

            GetSQL_SetInvoiceIDToPurchaseCredit &= " WHERE ID =" & lPurchaseCreditID

        Catch ex As Exception
            GetSQL_SetInvoiceIDToPurchaseCredit = "EXEC LogCriticalError '" & Reflection. _
              MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Returns True when another invoice of the same creditor, not cancelled, already uses
    ''' sInvoiceNo, compared against InvoiceRef when bInvoiceRef is True and against InvoiceNo
    ''' otherwise. lExistID excludes the invoice being edited. A query error or exception also
    ''' returns True, so a failed check reads as a duplicate.
    ''' </summary>
    Public Shared Function IsExistInvoice(ByVal sInvoiceNo As String, ByVal lExistID As Long, ByVal lCreditorID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bInvoiceRef As Boolean = False) As Boolean


        IsExistInvoice = False
        Try

            Dim sSearchFilter As String = ""
            Dim sSql As String = ""
            Dim dtsDataSet As DataSet
            Dim sFieldName As String = ""

            If bInvoiceRef Then
                sFieldName = "InvoiceRef"
            Else
                sFieldName = "InvoiceNo"
            End If

            ' The column name comes from a fixed choice of two, and only the user value goes
            ' through Str2SQL.
            sSearchFilter = " WHERE " & sFieldName & " = " & typConnection.dbcConnector.Str2SQL(sInvoiceNo)
            sSearchFilter &= " AND ID <> " & lExistID
            sSearchFilter &= " AND CreditorID = " & lCreditorID
            ' Cancelled invoices are left out, so a cancelled invoice's number can be used again.
            sSearchFilter &= " AND StatusID <> " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)

            sSql = GetSQL_FMS_CreditorInvoice(typConnection, sSearchFilter)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection. _
                      MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' Error is treated like a match, so the caller sees a duplicate when it cannot
                    ' tell.
                    Return True
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try

        ' Reached only if DatasetIsEmpty returns a value outside the three cases handled above.
        Return False

    End Function


    ''' <summary>
    ''' Checks whether any invoice row has Reference equal to sCode. lCreditorID and lExceptID
    ''' narrow the search only when above 0. Unlike IsExistInvoice, cancelled invoices are included,
    ''' and a query error or exception returns False.
    ''' </summary>
    Public Shared Function IsExist_CreditorReference(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional lCreditorID As Long = 0, Optional lExceptID As Long = 0) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim dtsDataSet As DataSet

            Dim sSql As String = ""

            ' SELECT * is enough here, since only the presence of a row is checked.
            sSql = " SELECT * FROM [FMS_CreditorInvoice] WHERE [Reference] = " & typConnection.dbcConnector.Str2SQL(sCode)

            If lCreditorID > 0 Then sSql &= " AND  CreditorID = " & lCreditorID
            If lExceptID > 0 Then sSql &= " AND  ID <> " & lExceptID


            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection. _
                      MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False 'No records founded
                Case TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' bResult is never changed, so this return yields False and is reached only after the
        ' Catch.
        Return bResult

    End Function
    ''' <summary>
    ''' Builds the INSERT for a new invoice. The column list and the VALUES list must stay in the
    ''' same order, one to one, so a new column has to be added to both at matching positions.
    ''' StatusID is always written as Entered, whatever the object holds, and EnteredDate and
    ''' LastUpdated come from the database server's clock.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CreditorInvoice(ByVal typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_FMS_CreditorInvoice = ""

        Try

            With typFMS_CreditorInvoice

                GetSQL_Insert_FMS_CreditorInvoice = " INSERT INTO [FMS_CreditorInvoice] "
                GetSQL_Insert_FMS_CreditorInvoice &= " ( "
                GetSQL_Insert_FMS_CreditorInvoice &= "  [InvoiceNo] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [InvoiceRef] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [AdjustNoteFlag] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [AdjustNoteInvoiceID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [InvoiceUpdated] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [IsDistributed] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [StatusID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [CreditorID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [BasCategoryID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [DocReferenceID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [DocReferenceTypeID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [GrossAmount] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [TaxAmount] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [Discount] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [NettAmount] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [BasGSTFreeAmount] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [Notes] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [InvoiceDoc] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [Reference] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [InvoiceDate] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [DueDate] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [NumField1] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [NumField2] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [TextField1] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [TextField2] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [FlagField1] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [FlagField2] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [FlagField3] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [GLPeriodID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [RecipientCreated] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [ReconciliatedFlag] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [PurchaseOrderID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [PurchaseOrderNo_FreeText] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [PurchaseCreditID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [EnteredDate] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [EnteredByID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [LastUpdated] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [LastUpdatedByID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [SenderReceiverID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [DoNotBackCalcTax] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [InvoicePrinted] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [DoNotApplyTax] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [PaymentApprovedFlag] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [ApprovedByID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [WhenApproved] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [IsNegativeGSTFree] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [PaymentHoldID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [CurrencyID] "
                GetSQL_Insert_FMS_CreditorInvoice &= ", [ExchangeRate] "
                GetSQL_Insert_FMS_CreditorInvoice &= " ) "
                GetSQL_Insert_FMS_CreditorInvoice &= " VALUES "
                GetSQL_Insert_FMS_CreditorInvoice &= " ( "

                ' @InvoiceNo exists only when InsertFMS_CreditorInvoice has placed its DECLARE/SET
                ' prefix in front of this text. With _AutoInvoiceNo True, this SQL cannot be run
                ' on its own.
                If ._AutoInvoiceNo Then
                    GetSQL_Insert_FMS_CreditorInvoice &= "  @InvoiceNo "
                Else
                    GetSQL_Insert_FMS_CreditorInvoice &= "  " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                End If

                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Str2SQL(.InvoiceRef)
                ' Enum and flag values are written as their integer values through CInt.
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.AdjustNoteFlag)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .AdjustNoteInvoiceID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.InvoiceUpdated)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.IsDistributed)
                ' The Entered status ID is looked up through clsInvoiceStatus, so every new
                ' invoice starts at that status.
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .CreditorID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .BasCategoryID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .DocReferenceID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .DocReferenceTypeID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .GrossAmount
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .TaxAmount
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .Discount
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .NettAmount
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .BasGSTFreeAmount
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Str2SQL(.InvoiceDoc)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Date2SQL(.DueDate)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .NumField1
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .NumField2
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.FlagField1)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.FlagField2)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.FlagField3)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .GLPeriodID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .RecipientCreated
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.ReconciliatedFlag)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .PurchaseOrderID
                ' Goes through Str2RowFilter, where every other text column in this statement goes
                ' through Str2SQL.
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Str2RowFilter(.PurchaseOrderNo_FreeText)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .PurchaseCreditID
                ' EnteredDate and LastUpdated both take the server's current time, so the two are
                ' equal on a new row.
                GetSQL_Insert_FMS_CreditorInvoice &= ", GetDate() "
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .EnteredByID
                GetSQL_Insert_FMS_CreditorInvoice &= ", getdate() "
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .LastUpdatedByID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .SenderReceiverID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.DoNotBackCalcTax)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .InvoicePrinted
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.DoNotApplyTax)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.PaymentApprovedFlag)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .ApprovedbyID
                ' WhenApproved is written even on insert, through the same Date2SQL conversion
                ' used for the other dates.
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & typConnection.dbcConnector.Date2SQL(.WhenApproved)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & CInt(.IsNegativeGSTFree)
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .PaymentHoldID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .CurrencyID
                GetSQL_Insert_FMS_CreditorInvoice &= ", " & .ExchangeRate
                GetSQL_Insert_FMS_CreditorInvoice &= " ) "

            End With

        Catch ex As Exception
            GetSQL_Insert_FMS_CreditorInvoice = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a full-row UPDATE by ID. Unlike the insert, it writes StatusID from the object. It
    ''' leaves EnteredDate, PurchaseOrderNo_FreeText, PaymentApprovedFlag, ApprovedByID and
    ''' WhenApproved untouched, so approval is changed here only through ApproveInvoicesForPayment
    ''' and GetSQL_UpdateInvoiceUpdatedFlag. LastUpdated is set from the server clock.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorInvoice(ByVal typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_FMS_CreditorInvoice = ""
        Try

            With typFMS_CreditorInvoice
                GetSQL_Update_FMS_CreditorInvoice = " UPDATE [FMS_CreditorInvoice] "
                GetSQL_Update_FMS_CreditorInvoice &= " SET "
                GetSQL_Update_FMS_CreditorInvoice &= "  [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                GetSQL_Update_FMS_CreditorInvoice &= ", [InvoiceRef] = " & typConnection.dbcConnector.Str2SQL(.InvoiceRef)
                GetSQL_Update_FMS_CreditorInvoice &= ", [AdjustNoteFlag] = " & CInt(.AdjustNoteFlag)
                GetSQL_Update_FMS_CreditorInvoice &= ", [AdjustNoteInvoiceID] = " & .AdjustNoteInvoiceID
                GetSQL_Update_FMS_CreditorInvoice &= ", [InvoiceUpdated] = " & CInt(.InvoiceUpdated)
                GetSQL_Update_FMS_CreditorInvoice &= ", [IsDistributed] = " & CInt(.IsDistributed)
                GetSQL_Update_FMS_CreditorInvoice &= ", [StatusID] = " & .StatusID
                GetSQL_Update_FMS_CreditorInvoice &= ", [CreditorID] = " & .CreditorID
                GetSQL_Update_FMS_CreditorInvoice &= ", [BasCategoryID] = " & .BasCategoryID
                GetSQL_Update_FMS_CreditorInvoice &= ", [DocReferenceID] = " & .DocReferenceID
                GetSQL_Update_FMS_CreditorInvoice &= ", [DocReferenceTypeID] = " & .DocReferenceTypeID
                GetSQL_Update_FMS_CreditorInvoice &= ", [GrossAmount] = " & .GrossAmount
                GetSQL_Update_FMS_CreditorInvoice &= ", [TaxAmount] = " & .TaxAmount
                GetSQL_Update_FMS_CreditorInvoice &= ", [Discount] = " & .Discount
                GetSQL_Update_FMS_CreditorInvoice &= ", [NettAmount] = " & .NettAmount
                GetSQL_Update_FMS_CreditorInvoice &= ", [BasGSTFreeAmount] = " & .BasGSTFreeAmount
                GetSQL_Update_FMS_CreditorInvoice &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_FMS_CreditorInvoice &= ", [InvoiceDoc] = " & typConnection.dbcConnector.Str2SQL(.InvoiceDoc)
                GetSQL_Update_FMS_CreditorInvoice &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                GetSQL_Update_FMS_CreditorInvoice &= ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                GetSQL_Update_FMS_CreditorInvoice &= ", [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate)
                GetSQL_Update_FMS_CreditorInvoice &= ", [NumField1] = " & .NumField1
                GetSQL_Update_FMS_CreditorInvoice &= ", [NumField2] = " & .NumField2
                GetSQL_Update_FMS_CreditorInvoice &= ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
                GetSQL_Update_FMS_CreditorInvoice &= ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
                GetSQL_Update_FMS_CreditorInvoice &= ", [FlagField1] = " & CInt(.FlagField1)
                GetSQL_Update_FMS_CreditorInvoice &= ", [FlagField2] = " & CInt(.FlagField2)
                GetSQL_Update_FMS_CreditorInvoice &= ", [FlagField3] = " & CInt(.FlagField3)
                GetSQL_Update_FMS_CreditorInvoice &= ", [GLPeriodID] = " & .GLPeriodID
                GetSQL_Update_FMS_CreditorInvoice &= ", [RecipientCreated] = " & .RecipientCreated
                GetSQL_Update_FMS_CreditorInvoice &= ", [ReconciliatedFlag] = " & CInt(.ReconciliatedFlag)
                GetSQL_Update_FMS_CreditorInvoice &= ", [PurchaseOrderID] = " & .PurchaseOrderID
                GetSQL_Update_FMS_CreditorInvoice &= ", [PurchaseCreditID] = " & .PurchaseCreditID

                GetSQL_Update_FMS_CreditorInvoice &= ", [EnteredByID] = " & .EnteredByID
                GetSQL_Update_FMS_CreditorInvoice &= ", [LastUpdated] = getdate() "
                GetSQL_Update_FMS_CreditorInvoice &= ", [LastUpdatedByID] = " & .LastUpdatedByID
                GetSQL_Update_FMS_CreditorInvoice &= ", [SenderReceiverID] = " & .SenderReceiverID
                GetSQL_Update_FMS_CreditorInvoice &= ", [DoNotBackCalcTax] = " & CInt(.DoNotBackCalcTax)
                GetSQL_Update_FMS_CreditorInvoice &= ", [InvoicePrinted] = " & .InvoicePrinted
                GetSQL_Update_FMS_CreditorInvoice &= ", [DoNotApplyTax] = " & CInt(.DoNotApplyTax)
                GetSQL_Update_FMS_CreditorInvoice &= ", [IsNegativeGSTFree] = " & CInt(.IsNegativeGSTFree)
                GetSQL_Update_FMS_CreditorInvoice &= ", [PaymentHoldID] = " & .PaymentHoldID
                GetSQL_Update_FMS_CreditorInvoice &= ", [CurrencyID] = " & .CurrencyID
                GetSQL_Update_FMS_CreditorInvoice &= ", [ExchangeRate] = " & .ExchangeRate

                GetSQL_Update_FMS_CreditorInvoice &= " WHERE "
                GetSQL_Update_FMS_CreditorInvoice &= " [ID] "
                GetSQL_Update_FMS_CreditorInvoice &= " = "
                ' Without this ID the statement would update every invoice row, so the WHERE text
                ' must always be completed.
                GetSQL_Update_FMS_CreditorInvoice &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_FMS_CreditorInvoice = "EXEC LogCriticalError '" & Reflection. _
              MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the invoice row by ID. Distributions, containers, invoice-PO rows and PO links
    ''' are not touched by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorInvoice(ByVal typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_FMS_CreditorInvoice = ""
        Try
            GetSQL_Delete_FMS_CreditorInvoice = " DELETE [FMS_CreditorInvoice] "
            GetSQL_Delete_FMS_CreditorInvoice &= " WHERE "
            GetSQL_Delete_FMS_CreditorInvoice &= " [ID] = " & typFMS_CreditorInvoice.ID
        Catch ex As Exception
            GetSQL_Delete_FMS_CreditorInvoice = "EXEC LogCriticalError '" & Reflection. _
              MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The column list matches the names Populate_FMS_CreditorInvoice reads, so columns must be
    ''' added here and there together. sCondition is appended verbatim, so it must start with WHERE
    ''' or be empty, which selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorInvoice(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_CreditorInvoice = ""
        Try
            GetSQL_FMS_CreditorInvoice = " SELECT "
            GetSQL_FMS_CreditorInvoice &= "  [ID] "
            GetSQL_FMS_CreditorInvoice &= ", [InvoiceNo] "
            GetSQL_FMS_CreditorInvoice &= ", [InvoiceRef] "
            GetSQL_FMS_CreditorInvoice &= ", [AdjustNoteFlag] "
            GetSQL_FMS_CreditorInvoice &= ", [AdjustNoteInvoiceID] "
            GetSQL_FMS_CreditorInvoice &= ", [InvoiceUpdated] "
            GetSQL_FMS_CreditorInvoice &= ", [IsDistributed] "
            GetSQL_FMS_CreditorInvoice &= ", [StatusID] "
            GetSQL_FMS_CreditorInvoice &= ", [CreditorID] "
            GetSQL_FMS_CreditorInvoice &= ", [BasCategoryID] "
            GetSQL_FMS_CreditorInvoice &= ", [DocReferenceID] "
            GetSQL_FMS_CreditorInvoice &= ", [DocReferenceTypeID] "
            GetSQL_FMS_CreditorInvoice &= ", [GrossAmount] "
            GetSQL_FMS_CreditorInvoice &= ", [TaxAmount] "
            GetSQL_FMS_CreditorInvoice &= ", [Discount] "
            GetSQL_FMS_CreditorInvoice &= ", [NettAmount] "
            GetSQL_FMS_CreditorInvoice &= ", [BasGSTFreeAmount] "
            GetSQL_FMS_CreditorInvoice &= ", [Notes] "
            GetSQL_FMS_CreditorInvoice &= ", [InvoiceDoc] "
            GetSQL_FMS_CreditorInvoice &= ", [Reference] "
            GetSQL_FMS_CreditorInvoice &= ", [InvoiceDate] "
            GetSQL_FMS_CreditorInvoice &= ", [DueDate] "
            GetSQL_FMS_CreditorInvoice &= ", [NumField1] "
            GetSQL_FMS_CreditorInvoice &= ", [NumField2] "
            GetSQL_FMS_CreditorInvoice &= ", [TextField1] "
            GetSQL_FMS_CreditorInvoice &= ", [TextField2] "
            GetSQL_FMS_CreditorInvoice &= ", [FlagField1] "
            GetSQL_FMS_CreditorInvoice &= ", [FlagField2] "
            GetSQL_FMS_CreditorInvoice &= ", [FlagField3] "
            GetSQL_FMS_CreditorInvoice &= ", [GLPeriodID] "
            GetSQL_FMS_CreditorInvoice &= ", [RecipientCreated] "
            GetSQL_FMS_CreditorInvoice &= ", [ReconciliatedFlag] "
            GetSQL_FMS_CreditorInvoice &= ", [PurchaseOrderID] "
            GetSQL_FMS_CreditorInvoice &= ", [PurchaseOrderNo_FreeText] "
            GetSQL_FMS_CreditorInvoice &= ", [PurchaseCreditID] "
            GetSQL_FMS_CreditorInvoice &= ", [EnteredDate] "
            GetSQL_FMS_CreditorInvoice &= ", [EnteredByID] "
            GetSQL_FMS_CreditorInvoice &= ", [LastUpdated] "
            GetSQL_FMS_CreditorInvoice &= ", [LastUpdatedByID] "
            GetSQL_FMS_CreditorInvoice &= ", [SenderReceiverID] "
            GetSQL_FMS_CreditorInvoice &= ", [DoNotBackCalcTax] "
            GetSQL_FMS_CreditorInvoice &= ", [InvoicePrinted] "
            GetSQL_FMS_CreditorInvoice &= ", [DoNotApplyTax] "
            GetSQL_FMS_CreditorInvoice &= ", [PaymentApprovedFlag] "
            GetSQL_FMS_CreditorInvoice &= ", [ApprovedByID] "
            GetSQL_FMS_CreditorInvoice &= ", [WhenApproved] "
            GetSQL_FMS_CreditorInvoice &= ", [IsNegativeGSTFree] "
            GetSQL_FMS_CreditorInvoice &= ", [PaymentHoldID] "
            GetSQL_FMS_CreditorInvoice &= ", [CurrencyID] "
            GetSQL_FMS_CreditorInvoice &= ", [ExchangeRate] "
            GetSQL_FMS_CreditorInvoice &= " FROM [FMS_CreditorInvoice] "
            GetSQL_FMS_CreditorInvoice &= sCondition
        Catch ex As Exception
            GetSQL_FMS_CreditorInvoice = "EXEC LogCriticalError '" & Reflection. _
              MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets InvoiceUpdated and the matching status: Yes gives Updated, No gives Entered. GLPeriodID
    ''' is written in both cases. Setting No also clears payment approval (flag 0, approver 0,
    ''' WhenApproved NULL), so an invoice taken back to Entered has to be approved again. The
    ''' trailing newline lets callers join this statement with others in one batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceUpdatedFlag(ByVal lInvoiceID As Long, ByVal ynValue As YesNoType, ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_UpdateInvoiceUpdatedFlag = ""
        Try
            GetSQL_UpdateInvoiceUpdatedFlag = " UPDATE [FMS_CreditorInvoice] "
            GetSQL_UpdateInvoiceUpdatedFlag &= " SET "
            GetSQL_UpdateInvoiceUpdatedFlag &= " [InvoiceUpdated] = " & CInt(ynValue) & " "
            If ynValue = YesNoType.Yes Then
                GetSQL_UpdateInvoiceUpdatedFlag &= " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection) & " "
            Else
                GetSQL_UpdateInvoiceUpdatedFlag &= " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection) & " "
            End If
            GetSQL_UpdateInvoiceUpdatedFlag &= " , [GLPeriodID] = " & lGLPeriodID
            If ynValue = YesNoType.No Then
                GetSQL_UpdateInvoiceUpdatedFlag &= " , PaymentApprovedFlag = " & CInt(0)
                GetSQL_UpdateInvoiceUpdatedFlag &= " , ApprovedByID = 0, WhenApproved = NULL "
            End If

            GetSQL_UpdateInvoiceUpdatedFlag &= " WHERE "
            GetSQL_UpdateInvoiceUpdatedFlag &= " [ID] = " & lInvoiceID & " " & vbNewLine
        Catch ex As Exception
            GetSQL_UpdateInvoiceUpdatedFlag = "EXEC LogCriticalError '" & Reflection. _
              MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets IsDistributed and moves the status between Distributed (Yes) and Updated (No), so
    ''' clearing distribution returns the invoice to its updated state, not to Entered. Ends with a
    ''' newline for batching.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceDistributedFlag(ByVal lInvoiceID As Long, ByVal ynValue As YesNoType, ByVal typConnection As clsConnectionVars) As String
        GetSQL_UpdateInvoiceDistributedFlag = ""
        Try
            GetSQL_UpdateInvoiceDistributedFlag = " UPDATE [FMS_CreditorInvoice] "
            GetSQL_UpdateInvoiceDistributedFlag &= " SET "
            GetSQL_UpdateInvoiceDistributedFlag &= " [IsDistributed] = " & CInt(ynValue) & " "
            If ynValue = YesNoType.Yes Then
                GetSQL_UpdateInvoiceDistributedFlag &= " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Distributed, typConnection) & " "
            Else
                GetSQL_UpdateInvoiceDistributedFlag &= " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection) & " "
            End If
            GetSQL_UpdateInvoiceDistributedFlag &= " WHERE "
            GetSQL_UpdateInvoiceDistributedFlag &= " [ID] = " & lInvoiceID & " " & vbNewLine
        Catch ex As Exception
            GetSQL_UpdateInvoiceDistributedFlag = "EXEC LogCriticalError '" & Reflection. _
              MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the search-clause overload, so both
    ''' overloads load related data the same way.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoice(ByVal lFMS_CreditorInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bGetSenderReceiver As Boolean = True, Optional ByVal bGetInvoiceFullDetails As Boolean = False) As cls_FMS_CreditorInvoice

        GetFMS_CreditorInvoice = New cls_FMS_CreditorInvoice

        Try

            ' The String first argument makes this call resolve to the clause overload, not
            ' recurse into this one.
            GetFMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(" WHERE [ID] = " & lFMS_CreditorInvoiceID, typConnection, bGetSenderReceiver, bGetInvoiceFullDetails)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Reads the first matching invoice only. The creditor is always attached, the sender/receiver
    ''' by default, and distributions and containers only when bGetInvoiceFullDetails is True. When
    ''' nothing matches, PopulateCreditor still runs using the blank object's CreditorID.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoice(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bGetSenderReceiver As Boolean = True, Optional ByVal bGetInvoiceFullDetails As Boolean = False) As cls_FMS_CreditorInvoice

        GetFMS_CreditorInvoice = New cls_FMS_CreditorInvoice

        Try

            Dim sSql As String

            sSql = ""
            sSql = GetSQL_FMS_CreditorInvoice(typConnection, sSearchClause)

            ' Row 0 is passed explicitly, so with several matches the result depends on the
            ' database's row order.
            GetFMS_CreditorInvoice = Populate_FMS_CreditorInvoice(typConnection.dbcConnector.GetDataSet(sSql), typConnection, 0)

            PopulateCreditor(GetFMS_CreditorInvoice, typConnection)
            If bGetSenderReceiver Then
                PopulateSenderReceiver(GetFMS_CreditorInvoice, typConnection)
            End If

            If bGetInvoiceFullDetails Then
                ' Both detail lists are keyed on the loaded ID, so on no match they are fetched
                ' for the blank object's ID.
                GetFMS_CreditorInvoice.InvoiceDistributions = clsCreditorInvoiceDistribution.GetCreditorInvoiceDistributions(GetFMS_CreditorInvoice.ID, typConnection)

                GetFMS_CreditorInvoice.InvoiceContainers = clsCreditorInvoiceContainer.GetCreditorInvoiceContainers_GenericList(GetFMS_CreditorInvoice.ID, typConnection)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Looks up a single invoice either by ID or by invoice number for iGetDetails callers. On a
    ''' single match, lID, sCode (the invoice number) and sDescription (always empty) are written
    ''' back through ByRef. No match, more than one match, or an error returns False. sSearch1
    ''' filters InvoiceUpdated, sSearch2 filters CreditorID in non-ID searches, and _bInvoiceOnly
    ''' picks the AdjustNoteFlag value.
    ''' </summary>
    Private Function IGetDetails_GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String
            Dim dtsDataSet As DataSet
            sSQL = ""

            sSQL &= " SELECT "
            ' TOP 2 is enough to tell one match from several without reading every duplicate. An
            ' ID search needs no limit.
            If eSearch <> eSearchField.ID Then sSQL &= "  TOP 2 "
            sSQL &= "  [ID] "
            sSQL &= "  , [InvoiceNo] "
            sSQL &= " FROM "
            sSQL &= "   [FMS_CreditorInvoice] "
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [ID] = " & lID
            Else
                sSQL &= " WHERE "

                ' eSearchField.Code is the one case that adds a condition after WHERE.
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " [InvoiceNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                End Select


                ' Val returns 0 for empty or non-numeric text, so such input means no creditor
                ' filter. Example: sSearch2 "12" adds CreditorID = 12.
                If Val(sSearch2) <> 0 Then
                    sSQL &= " AND CreditorID = " & CLng(Val(sSearch2))
                End If
            End If

            ' Applied in both the ID and the code search. An empty sSearch1 means any
            ' InvoiceUpdated value, while "1" becomes InvoiceUpdated = 1.
            If sSearch1 <> "" Then
                sSQL &= " AND [InvoiceUpdated] = " & CLng(Val(sSearch1))
            End If

            If _bInvoiceOnly Then
                sSQL &= " AND [AdjustNoteFlag] = " & YesNoType.No
            Else
                sSQL &= " AND [AdjustNoteFlag] = " & YesNoType.Yes
            End If

            dtsDataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection. _
                      MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the number is ambiguous under these filters, so nothing is
                    ' returned instead of guessing one.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = CStr(dtsDataSet.Tables(0).Rows(0).Item("InvoiceNo"))
                        sDescription = ""
                        lID = CLng(dtsDataSet.Tables(0).Rows(0).Item("ID"))
                        Return True
                    End If
            End Select

        Catch ex As Exception
            ' Unlike the other methods, exceptions here are reported with Exclamation rather than
            ' Critical.
            chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Cancels an invoice only if its stored status still equals lExistStatusID, the status the
    ''' caller last saw. On a mismatch it shows a message and returns False. Otherwise one batch
    ''' cancels the invoice, flags the linked PO's stock distributions for redistribution, unlinks
    ''' the PO or POs, unlinks any purchase credit, and for the two subcontractor invoice types adds
    ''' a follow-up step. The batch is run by clsCommonFunctions.CompleteTransaction.
    ''' </summary>
    Public Shared Function CancelInvoice(ByVal lInvoiceID As Long, ByVal lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        CancelInvoice = False

        Try
            Dim sSql As String = ""
            Dim typFMS_CreditorInvoice As New cls_FMS_CreditorInvoice

            'Check Invoice status is not already posted
            typFMS_CreditorInvoice = GetFMS_CreditorInvoice(lInvoiceID, typConnection)
            With typFMS_CreditorInvoice
                ' The invoice is re-read from the database just before the check, so a status
                ' change by another user since the caller's read is caught.
                If .StatusID <> lExistStatusID Then
                    typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoice_1", MsgBoxStyle.Exclamation)
                    Return False
                End If

                sSql = " UPDATE [FMS_CreditorInvoice] "
                sSql &= " SET [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)
                sSql &= " WHERE [ID] = " & lInvoiceID

                'This also invalidates stock allocations to this PO
                sSql &= " UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & YesNoType.Yes
                sSql &= " FROM PurchaseOrder "
                sSql &= " INNER JOIN WMS_StockDistribution ON WMS_StockDistribution.DocumentID = PurchaseOrder.ID AND WMS_StockDistribution.DocumentType = " & 10
                ' With a PurchaseOrderID only that PO is affected. Without one, every PO whose
                ' InvoiceID is this invoice is affected.
                If .PurchaseOrderID > 0 Then
                    sSql &= " WHERE PurchaseOrder.ID = " & .PurchaseOrderID & vbNewLine
                Else
                    sSql &= " WHERE PurchaseOrder.InvoiceID = " & .ID & vbNewLine
                End If

                'Remove Invoice ID from any exiting PO 
                sSql &= " UPDATE PurchaseOrder "
                sSql &= "   SET InvoiceID = 0 "
                ' Unlinked POs go back to the Priced financial status, as in
                ' GetSQL_RemoveInvoiceIDFromPurchaseOrder.
                sSql &= " , FinancialStatusID = " & clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Priced, typConnection)
                If .PurchaseOrderID > 0 Then
                    sSql &= " WHERE ID = " & .PurchaseOrderID
                Else
                    sSql &= " WHERE InvoiceID = " & .ID
                End If
                sSql &= vbNewLine


                'Remove OrderID from PurchaseCredit
                If .PurchaseCreditID > 0 Then
                    sSql &= " UPDATE PurchaseCredit "
                    sSql &= "   SET InvoiceID = 0 "

                    sSql &= " , FinancialStatusID = " & clsPurchaseCreditFinStatusVar.GetValue(ePurchaseCreditFinStatus.Priced, typConnection)

                    sSql &= " WHERE ID = " & .PurchaseCreditID & vbNewLine
                End If

                'if invoice belongs to subcontractor Invoices then remove subcontractor payment if not yet paid
                With typFMS_CreditorInvoice
                    ' DocReferenceTypeID is compared with the parameter IDs of the two
                    ' subcontractor invoice types, fetched each call. Any other type adds nothing
                    ' to the batch.
                    Select Case .DocReferenceTypeID
                        Case CLng(clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.LocalSubcontractorInvoice, ManageParameters.ReturnTypes.ID, typConnection))
                            ' For local subcontractor invoices, the SQL appended comes from
                            ' clsSubcontractorPaymentFunction and is keyed by the invoice ID.
                            sSql &= clsSubcontractorPaymentFunction.GetSQL_CancelSubcontractorPaymentByInvoiceID(lInvoiceID, typConnection)
                        Case CLng(clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.LinehaulSubcontractorInvoice, ManageParameters.ReturnTypes.ID, typConnection))
                            'Set manifest status to entered
                            sSql &= clsManifestInvoicingFunction.GetSQL_UpdateManifestFinancialStatus(.DocReferenceID, eSubcontractorPaymentStatus.Entered, typConnection)
                    End Select
                End With


                ' All statements run in one call, so either the whole cancellation is applied or
                ' the result reports failure.
                Return clsCommonFunctions.CompleteTransaction(typConnection, sSql)
            End With

        Catch ex As Exception
            ' After an exception the function returns its initial False.
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes the printed flag for one invoice: YesNoType.Yes by default, YesNoType.No when
    ''' bIsPrinted is False. Runs through ExecSQL directly, outside any transaction this class
    ''' opens, and reports the connector error on failure.
    ''' </summary>
    Public Shared Function SetInvoicePrinted(lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bIsPrinted As Boolean = True) As Boolean

        SetInvoicePrinted = False
        Dim nPrintFlag As Integer = YesNoType.Yes

        Try
            If bIsPrinted = False Then
                nPrintFlag = YesNoType.No
            End If

            Dim sSql As String = ""

            sSql = " UPDATE [FMS_CreditorInvoice] "
            sSql &= " SET [InvoicePrinted] = " & nPrintFlag
            sSql &= " WHERE [ID] = " & lInvoiceID
            SetInvoicePrinted = typConnection.dbcConnector.ExecSQL(sSql)
            If SetInvoicePrinted = False Then
                typConnection.chlHandler.Err_Handler(Reflection. _
                  MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Marks every listed invoice as printed with the literal 1 in one statement. An empty list
    ''' produces an IN clause with nothing inside, which SQL Server rejects, so the call reports the
    ''' error and returns False.
    ''' </summary>
    Public Shared Function SetInvoicePrinted(lstInvoiceIDs As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean

        SetInvoicePrinted = False

        Try

            Dim sSql As String = ""

            sSql = " UPDATE [FMS_CreditorInvoice] "
            sSql &= " SET [InvoicePrinted] = 1 "
            sSql &= " WHERE [ID] IN ( "
            ' Builds a comma-separated ID list. Example: {3, 8} gives WHERE [ID] IN ( 3, 8 ).
            For nIndex = 0 To lstInvoiceIDs.Count - 1
                If nIndex > 0 Then
                    sSql &= ", "
                End If
                sSql &= lstInvoiceIDs(nIndex)
            Next
            sSql &= " ) "
            SetInvoicePrinted = typConnection.dbcConnector.ExecSQL(sSql)
            If SetInvoicePrinted = False Then
                typConnection.chlHandler.Err_Handler(Reflection. _
                  MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the ID of a non-cancelled invoice with this number for this creditor, or 0 when
    ''' there is none or the query fails. With several matches the first returned row is used.
    ''' </summary>
    Public Shared Function GetInvoiceID(ByVal sInvoiceNo As String, ByVal lCreditorID As Long, ByVal typConnection As clsConnectionVars) As Long

        GetInvoiceID = 0

        Try
            Dim sSearchFilter As String = ""
            Dim sSql As String = ""

            With typConnection.dbcConnector
                sSearchFilter = " WHERE [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(sInvoiceNo)
                sSearchFilter &= " AND CreditorID = " & lCreditorID
                sSearchFilter &= " AND StatusID <> " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)

                sSql = GetSQL_FMS_CreditorInvoice(typConnection, sSearchFilter)
                Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection. _
                          MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        ' The ID is read through ToString and Val, then narrowed to Long by the
                        ' function's return type.
                        GetInvoiceID = Val(dtsDataSet.Tables(0).Rows.Item(0).Item("ID").ToString)
                End Select


            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same test as IsExistInvoice with bInvoiceRef True: another non-cancelled invoice of this
    ''' creditor, excluding lInvoiceID, with the same InvoiceRef. A query error or exception returns
    ''' False here instead of True.
    ''' </summary>
    Public Shared Function CheckInvoiceRefExists(ByVal sInvoiceRef As String, ByVal lCreditorID As Long, ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        CheckInvoiceRefExists = False

        Try
            Dim sSearchFilter As String = ""
            Dim sSql As String = ""

            With typConnection.dbcConnector
                sSearchFilter = " WHERE [InvoiceRef] = " & typConnection.dbcConnector.Str2SQL(sInvoiceRef)
                sSearchFilter &= " AND CreditorID = " & lCreditorID
                sSearchFilter &= " AND ID <> " & lInvoiceID
                sSearchFilter &= " AND StatusID <> " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)

                sSql = GetSQL_FMS_CreditorInvoice(typConnection, sSearchFilter)
                Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection. _
                          MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        CheckInvoiceRefExists = True
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection. _
              MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Renders the FMS_RecipientCreatedInvoice report for one invoice to the given PDF path through
    ''' clsPrinting.PrintToPDF, and returns its result. Any exception gives False.
    ''' </summary>
    Public Shared Function PrintInvoiceToPDF(ByVal lInvoiceID As Long, ByVal sFilePathAndFilename As String, ByVal typConnection As clsConnectionVars) As Boolean
        PrintInvoiceToPDF = False
        Try
            Dim typPrinterSettings As New System.Drawing.Printing.PrinterSettings
            Dim hshParameters As New Hashtable
            ' The report receives the invoice ID under the %InvoiceID% key.
            hshParameters.Item("%InvoiceID%") = lInvoiceID
            PrintInvoiceToPDF = clsPrinting.PrintToPDF(sFilePathAndFilename, "FMS_RecipientCreatedInvoice", typConnection, hshParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Approves the listed invoices for payment in one statement. Only invoices already updated and
    ''' not yet approved change, so IDs outside those states are passed over, not rejected. The
    ''' approver is the current user's ID and the time comes from the server clock. String.Join
    ''' turns {4, 9} into "4,9". An empty list produces IN (), which SQL Server rejects.
    ''' </summary>
    Public Shared Function ApproveInvoicesForPayment(ByVal lstInvoiceID As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "UPDATE FMS_CreditorInvoice SET PaymentApprovedFlag = " & YesNoType.Yes
            sSQL &= " , ApprovedbyID = " & typConnection.chlHandler.UserID
            sSQL &= " , WhenApproved = GetDate() "
            sSQL &= " FROM FMS_CreditorInvoice "
            sSQL &= " WHERE ID IN (" & String.Join(",", lstInvoiceID) & ") "
            sSQL &= " AND PaymentApprovedFlag = " & YesNoType.No
            sSQL &= " AND InvoiceUpdated = " & YesNoType.Yes
            Dim blnResult As Boolean = typConnection.dbcConnector.ExecSQL(sSQL)
            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
            Return blnResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the payment hold on the listed invoices, but only if none of them is record-locked.
    ''' Any lock aborts the whole call before any row changes, and a message is shown naming each
    ''' locked invoice and who holds it. Only rows with a nonzero PaymentHoldID are updated.
    ''' </summary>
    Public Shared Function RemovePaymentHoldForInvoices(ByVal lstInvoiceID As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sRecordsLocked As String = ""
            For Each lInvoiceID In lstInvoiceID
                Dim sLockedByUser As String = ""
                ' The lock type ID is looked up from the RECORD_LOCK_TYPE parameters on each pass
                ' through the loop.
                Dim typRecordLock As cls_RecordLock = clsRecordLock.Populate(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, eRecordLockType.CreditorInvoice), lInvoiceID, typConnection)
                ' Any result other than False, including an error, is treated as locked, so an
                ' uncertain lock state blocks the update.
                If clsRecordLock.CheckLock(typRecordLock, False, typConnection, sLockedByUser) <> TrueFalseErrorType.False Then
                    ' The invoice is loaded without its sender/receiver, since only its number is
                    ' needed for the message.
                    Dim sInvoiceNo As String = clsCreditorInvoice.GetFMS_CreditorInvoice(lInvoiceID, typConnection, False).InvoiceNo
                    ' Adds the invoice number and the lock holder's name to the message text.
                    sRecordsLocked &= "Invoice " & sInvoiceNo & " locked by " & sLockedByUser
                End If
            Next
            If sRecordsLocked <> "" Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", MsgBoxStyle.Exclamation, sRecordsLocked)
                Return False
            End If

            ' Runs only after every invoice has passed the lock check, so holds are cleared for
            ' all listed invoices or for none.
            sSQL = "UPDATE FMS_CreditorInvoice SET PaymentHoldID = 0 "
            sSQL &= " FROM FMS_CreditorInvoice "
            sSQL &= " WHERE ID IN (" & String.Join(",", lstInvoiceID) & ") "
            sSQL &= " AND PaymentHoldID <> 0 "
            Dim blnResult As Boolean = typConnection.dbcConnector.ExecSQL(sSQL)
            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
            Return blnResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The class holds no managed or unmanaged resources, so disposing only sets the flag.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
