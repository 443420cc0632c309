''' <summary>
''' Forecast document sources, implicitly numbered from SalesOrder at 1 to DailyAvarageForecast at
''' 13.
''' </summary>
Public Enum eForecastDocumentType
    SalesOrder = 1
    PurchaseOrder
    MFGJobIssue
    MFGJobComplete
    BatchCardIssue
    BatchCardComp
    Initial
    Closing
    SalesForecast
    PurchaseForecast
    BatchForecastIssue
    BatchForecastComp
    DailyAvarageForecast
End Enum
