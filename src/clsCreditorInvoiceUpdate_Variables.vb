''' <summary>
''' Loads at construction the values needed when updating creditor invoices: the BAS document type
''' IDs for creditor adjustment notes and creditor invoices, the G14 and G18 BAS category IDs, and
''' the default tax rate. A failure is reported through the error handler and leaves any fields not
''' yet set at zero.
''' </summary>
Public Class clsCreditorInvoiceUpdate_Variables

  Public lBASDocTypeID_CreditNote As Long
  Public lBASDocTypeID_Invoice As Long
  Public lG14_ID As Long
  Public lG18_ID As Long
  Public decDefaultTaxRate As Decimal

  Public Sub New(ByVal typConnection As clsConnectionVars)

    Try
      lBASDocTypeID_CreditNote = typConnection.prmParameters.GetParamID("BAS_DOCUMENT_TYPE", SearchParam_Types.NumField1, eBasDocumentType.CreditorAdjustmentNote, SearchParam_SortByTypes.TextField1)
      lBASDocTypeID_Invoice = typConnection.prmParameters.GetParamID("BAS_DOCUMENT_TYPE", SearchParam_Types.NumField1, eBasDocumentType.CreditorInvoice, SearchParam_SortByTypes.TextField1)
      lG14_ID = clsBASCategory.GetBASCategoryID(eBASCategories.G14, typConnection)
      lG18_ID = clsBASCategory.GetBASCategoryID(eBASCategories.G18, typConnection)

      decDefaultTaxRate = clsTax.GetDefaultTaxRate(typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

End Class
