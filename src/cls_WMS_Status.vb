''' <summary>
''' Status codes (Param NumField1) that the WMS invoice run writes back to the orders it invoices.
''' </summary>
Public Class cls_WMS_Status
    ''' <summary>SALES_ORDER_FINANCIAL_STATUS codes (those of eSalesOrdFinancialStatus).</summary>
    Public Enum SalesOrderFinancialStatus
        InvoiceRaisedForSalesOrder = 4
        Cancelled = 5
    End Enum

    ''' <summary>SALES_ORDER_PHYSICAL_STATUS codes (those of eSalesOrdPhysicalStatus).</summary>
    Public Enum SalesOrderOperationalStatus
        CancelledDespatch = 19
    End Enum

    ''' <summary>PURCHASE_CREDIT_FIN_STATUS codes (those of ePurchaseCreditFinStatus).</summary>
    Public Enum PurchaseCreditFinancialStatus
        InvoiceRaisedForPurchaseCredit = 3
    End Enum
End Class
