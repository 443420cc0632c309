''' <summary>
''' SALES_ORDER_FINANCIAL_STATUS code (NumField1) an order goes back to when its bulk pick is
''' reversed: not yet invoiced (eSalesOrdFinancialStatus.NonInvoiced).
''' </summary>
Public Enum ENUM_SO_FINANCIAL_STATUS
    Unpicked = 2
End Enum
