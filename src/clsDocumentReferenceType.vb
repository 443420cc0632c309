''' <summary>
''' Loads the document reference type parameter rows once into a DataView and resolves each kind of
''' ledger, order and stock document into a numeric ID held in a public field. The constructor calls
''' LoadData first, then calls GetDocumentRefType once per field, converting the returned text with
''' Val so that an unmatched lookup yields 0. GetDocumentRefType filters the shared view on
''' NumField1 and returns one chosen column of the single matching row as text. The view's RowFilter
''' is shared state: each lookup replaces it, so the view keeps the filter of whichever lookup ran
''' last.
''' </summary>
Public Class clsDocumentReferenceType

  ''' <summary>
  ''' Shared by every lookup. GetDocumentRefType rewrites its RowFilter on each call, so no caller
  ''' can rely on the filter staying the same between calls.
  ''' </summary>
  Private dtvDocRefType As DataView = Nothing

  ''' <summary>
  ''' These ID fields are filled once in the constructor. Each stays 0 when its row is missing or
  ''' duplicated, or when loading fails.
  ''' </summary>
  Public lDebtorInvoice As Long
  Public lDebtorCreditNote As Long
  Public lDebtorCashReceipt As Long
  Public lUnAllocatedCash As Long
  Public lUnAllocatedDiscount As Long
  Public lDebtorUnAllocatedAdjustment As Long
  Public lDebtorJournal As Long
  Public lDebtorInitialBalance As Long

  Public lCreditorInvoice As Long
  Public lCreditorAdjustmentNote As Long
  Public lCreditorJournal As Long
  Public lCreditorPayment As Long
  Public lUnAllocatedPayment As Long
  Public lCreditorUnAllocatedAdjustment As Long
  Public lCreditorInitialBalance As Long

  ''' <summary>
  ''' The constructor assigns these after the reconciliation, prompt payment, depreciation and
  ''' journal IDs. The order has no effect, because each lookup sets its own filter.
  ''' </summary>
  Public lSalesOrder As Long
  Public lSalesOrderTransfer As Long
  Public lPurchaseOrderReceipt As Long
  Public lPurchaseOrderTransfer As Long
  Public lPurchaseOrderInvoiced As Long
  Public lStockAdjustment As Long
  Public lStocktake As Long
  Public lStockMovement As Long
  Public lStockRevaluation As Long
  Public lJournalID As Long
  Public lReconciliationExtra As Long
  Public lPromptPayment As Long
  Public lAssetDepreciation As Long

  Public Sub New(typConnection As clsConnectionVars)
    Try

      LoadData(typConnection)
      ' Without this guard, every lookup would fail on the Nothing view and report one error per
      ' field. Exiting here leaves all IDs at 0.
      If dtvDocRefType Is Nothing Then Exit Sub
      ' Val turns the returned text into a number, so "" from a missed lookup becomes 0. The
      ' resulting Double is then narrowed into the Long field.
      lDebtorInvoice = Val(GetDocumentRefType(eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.ID, typConnection))
      lDebtorCreditNote = Val(GetDocumentRefType(eDocumentReferenceType.Credit, ManageParameters.ReturnTypes.ID, typConnection))
      lDebtorCashReceipt = Val(GetDocumentRefType(eDocumentReferenceType.Debtor_Receipt, ManageParameters.ReturnTypes.ID, typConnection))
      lUnAllocatedCash = Val(GetDocumentRefType(eDocumentReferenceType.UnAllocatedCash, ManageParameters.ReturnTypes.ID, typConnection))
      lUnAllocatedDiscount = Val(GetDocumentRefType(eDocumentReferenceType.UnAllocatedDiscount, ManageParameters.ReturnTypes.ID, typConnection))
      lDebtorUnAllocatedAdjustment = Val(GetDocumentRefType(eDocumentReferenceType.DebtorUnallocatedAdjustment, ManageParameters.ReturnTypes.ID, typConnection))
      lDebtorJournal = Val(GetDocumentRefType(eDocumentReferenceType.Debtor_Journal, ManageParameters.ReturnTypes.ID, typConnection))
      lDebtorInitialBalance = Val(GetDocumentRefType(eDocumentReferenceType.Debtor_InitialLoading, ManageParameters.ReturnTypes.ID, typConnection))

      lCreditorInvoice = Val(GetDocumentRefType(eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.ID, typConnection))
      lCreditorAdjustmentNote = Val(GetDocumentRefType(eDocumentReferenceType.Creditor_AdjustmentNote, ManageParameters.ReturnTypes.ID, typConnection))
      lCreditorJournal = Val(GetDocumentRefType(eDocumentReferenceType.Creditor_Journal, ManageParameters.ReturnTypes.ID, typConnection))
      lCreditorPayment = Val(GetDocumentRefType(eDocumentReferenceType.Creditor_Payment, ManageParameters.ReturnTypes.ID, typConnection))
      lUnAllocatedPayment = Val(GetDocumentRefType(eDocumentReferenceType.UnAllocated_Payment, ManageParameters.ReturnTypes.ID, typConnection))
      lCreditorUnAllocatedAdjustment = Val(GetDocumentRefType(eDocumentReferenceType.CreditorUnallocatedAdjustment, ManageParameters.ReturnTypes.ID, typConnection))
      lCreditorInitialBalance = Val(GetDocumentRefType(eDocumentReferenceType.Creditor_InitialLoading, ManageParameters.ReturnTypes.ID, typConnection))

      lReconciliationExtra = Val(GetDocumentRefType(eDocumentReferenceType.ReconciliationExtra, ManageParameters.ReturnTypes.ID, typConnection))
      lPromptPayment = Val(GetDocumentRefType(eDocumentReferenceType.PromptPayment, ManageParameters.ReturnTypes.ID, typConnection))
      lAssetDepreciation = Val(GetDocumentRefType(eDocumentReferenceType.AssetDepreciation, ManageParameters.ReturnTypes.ID, typConnection))
      lJournalID = Val(GetDocumentRefType(eDocumentReferenceType.Journal, ManageParameters.ReturnTypes.ID, typConnection))
      lSalesOrder = Val(GetDocumentRefType(eDocumentReferenceType.SalesOrder, ManageParameters.ReturnTypes.ID, typConnection))
      lSalesOrderTransfer = Val(GetDocumentRefType(eDocumentReferenceType.SalesOrderTransfer, ManageParameters.ReturnTypes.ID, typConnection))
      lPurchaseOrderReceipt = Val(GetDocumentRefType(eDocumentReferenceType.PurchaseOrderReceived, ManageParameters.ReturnTypes.ID, typConnection))
      lPurchaseOrderTransfer = Val(GetDocumentRefType(eDocumentReferenceType.PurchaseOrderTransfer, ManageParameters.ReturnTypes.ID, typConnection))
      lPurchaseOrderInvoiced = Val(GetDocumentRefType(eDocumentReferenceType.PurchaseOrderInvoiced, ManageParameters.ReturnTypes.ID, typConnection))
      lStockAdjustment = Val(GetDocumentRefType(eDocumentReferenceType.StockAdjustment, ManageParameters.ReturnTypes.ID, typConnection))
      lStocktake = Val(GetDocumentRefType(eDocumentReferenceType.Stocktake, ManageParameters.ReturnTypes.ID, typConnection))
      lStockMovement = Val(GetDocumentRefType(eDocumentReferenceType.StockMovement, ManageParameters.ReturnTypes.ID, typConnection))
      lStockRevaluation = Val(GetDocumentRefType(eDocumentReferenceType.StockRevaluation, ManageParameters.ReturnTypes.ID, typConnection))
    Catch ex As Exception
      ' An exception here stops the remaining assignments, so every field after the failing line
      ' keeps its default of 0.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Must run before any lookup, because GetDocumentRefType uses dtvDocRefType without checking it
  ''' for Nothing.
  ''' </summary>
  Private Sub LoadData(typConnection As clsConnectionVars)
    Try
      ' If this fails, dtvDocRefType stays Nothing. The constructor then skips its lookups, and any
      ' later lookup fails inside its own handler, reports the error, and returns "".
      dtvDocRefType = typConnection.prmParameters.GetParamDataView("DOCUMENT_REF_TYPE", True, False)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Finds the row whose NumField1 equals the requested type and returns the chosen column as text.
  ''' It returns "" when no row or several rows match, when eReturnField is not one of the handled
  ''' cases, or when an error is reported.
  ''' </summary>
  Public Function GetDocumentRefType(eDocRefType As eDocumentReferenceType, eReturnField As ManageParameters.ReturnTypes, typConnection As clsConnectionVars) As String
    Dim strReturnField As String = ""

    Try
      With dtvDocRefType
        ' The filter compares NumField1 with the enum value passed through Val. It replaces
        ' whatever filter the previous lookup left on the shared view.
        .RowFilter = " [Numfield1] = " & Val(eDocRefType)

        ' Requiring exactly one match means duplicate codes and missing codes are both treated as
        ' not found, and both leave the result as "".
        If .Count = 1 Then
          Select Case eReturnField
            Case ManageParameters.ReturnTypes.Description
              ' ToString on a DBNull column gives "", so a null Description reads the same as a
              ' missing row.
              strReturnField = .Item(0)("Description").ToString

            Case ManageParameters.ReturnTypes.ID
              ' The constructor uses only this branch; the other branches serve callers that pass
              ' a different return field.
              strReturnField = .Item(0)("ID").ToString

            Case ManageParameters.ReturnTypes.Numfield1
              strReturnField = .Item(0)("NumField1").ToString
            Case ManageParameters.ReturnTypes.Numfield2
              strReturnField = .Item(0)("NumField2").ToString
            Case ManageParameters.ReturnTypes.Numfield3
              strReturnField = .Item(0)("NumField3").ToString
            Case ManageParameters.ReturnTypes.Numfield4
              strReturnField = .Item(0)("NumField4").ToString
            Case ManageParameters.ReturnTypes.Numfield5
              strReturnField = .Item(0)("NumField5").ToString

            Case ManageParameters.ReturnTypes.FlagField1
              strReturnField = .Item(0)("FlagField1").ToString
            Case ManageParameters.ReturnTypes.FlagField2
              strReturnField = .Item(0)("FlagField2").ToString
            Case ManageParameters.ReturnTypes.FlagField3
              strReturnField = .Item(0)("FlagField3").ToString
            Case ManageParameters.ReturnTypes.FlagField4
              strReturnField = .Item(0)("FlagField4").ToString
            Case ManageParameters.ReturnTypes.FlagField5
              strReturnField = .Item(0)("FlagField5").ToString

            Case ManageParameters.ReturnTypes.TextField1
              strReturnField = .Item(0)("TextField1").ToString
            Case ManageParameters.ReturnTypes.TextField2
              strReturnField = .Item(0)("TextField2").ToString
            Case ManageParameters.ReturnTypes.TextField3
              strReturnField = .Item(0)("TextField3").ToString
            Case ManageParameters.ReturnTypes.TextField4
              strReturnField = .Item(0)("TextField4").ToString
            Case ManageParameters.ReturnTypes.TextField5
              strReturnField = .Item(0)("TextField5").ToString
          End Select
        End If
      End With

    Catch ex As Exception
      ' Errors such as a Nothing view or an unknown column name are reported here. The method then
      ' still returns its empty default, so callers see "" instead of an exception.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    ' Callers that convert the result with Val, as the constructor does, read every failure case
    ' as 0.
    Return strReturnField

  End Function

End Class
