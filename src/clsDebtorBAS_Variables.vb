' Caches database IDs in shared fields: the invoice run types, two BAS document types, the G01,
' G03 and G07 BAS categories, and the default tax rate. Other code can then compare record IDs
' against them without re-reading parameters. LoadData fills the fields from parameter datasets,
' and the constructor only calls it. GetRunTypeEnum maps an invoice type ID back to its run-type
' enum through a DataView kept from the INVOICE_RUN_TYPE load. All state is shared, and each
' method passes exceptions to the connection's error handler instead of rethrowing.
Imports Pricing.clsPricer
Imports DebtorCreditNotes_General.clsDocumentReferenceType
Imports DBConnector.DBCommonFunctionsEnums
Imports icsSync.I_Sync
Public Class clsDebtorBAS_Variables
    Public Shared lInvoiceTypeID_Consignment As Long
    Public Shared lInvoiceTypeID_Manual As Long
    Public Shared lInvoiceTypeID_ManualService As Long
    Public Shared lInvoiceTypeID_WMSInvoice As Long
    Public Shared lInvoiceTypeID_IMSInvoice As Long
    Public Shared lInvoiceTypeID_SalesOrder As Long
    Public Shared lInvoiceTypeID_PurchaseCredit As Long
    Public Shared lCreditNotesTypeID_Manual As Long
    Public Shared lCreditNotesTypeID_ManualService As Long
    Public Shared lQuoteTypeID_Manual As Long
    Public Shared lBASDocTypeID_CreditNote As Long
    Public Shared lBASDocTypeID_Invoice As Long
    Public Shared lG01_ID As Long
    Public Shared lG03_ID As Long
    Public Shared lG07_ID As Long
    Public Shared decDefaultTaxRate As Decimal
    Public Shared DocRefTypeInfo As clsDocumentReferenceType
    ''' <summary>
    ''' Language ID compared when deciding whether to rebuild DocRefTypeInfo; it is set only on a
    ''' load that gets past the early exit below.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' View over the INVOICE_RUN_TYPE rows; its RowFilter is overwritten by each GetRunTypeEnum
    ''' call, so all callers share the filter.
    ''' </summary>
    Private Shared _dtvView As DataView

    Public Sub New(typConnection As clsConnectionVars)
        Try

            LoadData(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Shared Sub LoadData(typConnection As clsConnectionVars)
        Try

            ' Refreshed on every call, even when the IDs below are already cached.
            decDefaultTaxRate = clsTax.GetDefaultTaxRate(typConnection)

            ' Or does not short-circuit, so both sides are evaluated; the reference types are
            ' rebuilt when absent or when the current language differs from the recorded one.
            If DocRefTypeInfo Is Nothing Or _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                DocRefTypeInfo = New clsDocumentReferenceType(typConnection)
            End If
            ' A nonzero Consignment ID is taken to mean the IDs are loaded; if no consignment row
            ' exists, every call repeats the full load.
            If lInvoiceTypeID_Consignment > 0 Then Exit Sub
            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

            Dim ds As DataSet = typConnection.prmParameters.GetParamDataset("INVOICE_RUN_TYPE", True, False)

            For iLoop As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' NumField1 holds the run-type enum value and ID the record key; values with no
                ' case are ignored, and if two rows share a value the later row's ID wins.
                Select Case ds.Tables(0).Rows(iLoop).Item("NumField1")
                    Case eInvoiceRunType.Consignment
                        lInvoiceTypeID_Consignment = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.Manual_Invoice
                        lInvoiceTypeID_Manual = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.Manual_CreditNotes
                        lCreditNotesTypeID_Manual = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.WMS_Invoice
                        lInvoiceTypeID_WMSInvoice = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.IMS_Invoice
                        lInvoiceTypeID_IMSInvoice = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.SalesOrder
                        lInvoiceTypeID_SalesOrder = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.Manual_Quote
                        lQuoteTypeID_Manual = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.Manual_ServiceInvoice
                        lInvoiceTypeID_ManualService = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.Manual_ServiceCreditNote
                        lCreditNotesTypeID_ManualService = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eInvoiceRunType.PurchaseCredit
                        lInvoiceTypeID_PurchaseCredit = ds.Tables(0).Rows(iLoop).Item("ID")
                End Select
            Next

            ' The view is made only when rows came back; otherwise it stays Nothing and
            ' GetRunTypeEnum calls LoadData again.
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = DBConnector.TrueFalseErrorType.False Then
                _dtvView = New DataView(ds.Tables(0))
            End If

            ds = typConnection.prmParameters.GetParamDataset("BAS_DOCUMENT_TYPE", True, False)

            For iLoop As Integer = 0 To ds.Tables(0).Rows.Count - 1
                Select Case ds.Tables(0).Rows(iLoop).Item("NumField1")
                    Case eBasDocumentType.DebtorAdjustmentNote
                        lBASDocTypeID_CreditNote = ds.Tables(0).Rows(iLoop).Item("ID")
                    Case eBasDocumentType.DebtorInvoice
                        lBASDocTypeID_Invoice = ds.Tables(0).Rows(iLoop).Item("ID")

                End Select
            Next
            ' Category IDs come from clsBASCategory rather than from the parameter datasets.
            lG01_ID = clsBASCategory.GetBASCategoryID(eBASCategories.G01, typConnection)
            lG03_ID = clsBASCategory.GetBASCategoryID(eBASCategories.G03, typConnection)
            lG07_ID = clsBASCategory.GetBASCategoryID(eBASCategories.G07, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Shared Function GetRunTypeEnum(lInvoiceTypeID As Long, typConnection As clsConnectionVars) As eInvoiceRunType
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)

            ' For example, ID 17 sets the filter to "ID = 17".
            _dtvView.RowFilter = "ID = " & lInvoiceTypeID
            ' Only an exact single match returns; no match or several matches fall through, and
            ' the function yields the enum's default value of 0.
            If _dtvView.Count = 1 Then Return CInt(_dtvView.Item(0).Item("NumField1"))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function
End Class
