''' <summary>
''' Groups preference keys as string constants so callers name each group by one fixed spelling.
''' Some constant names differ from their values.
''' </summary>
Public Class clsClientPrefGroupName
    ' GROUPS TAKEN FROM CLIENTPREF TABLE
    Public Const BatchCardPick As String = "BATCH_CARD_PICK"
    Public Const InventoryPricing As String = "INVENTORY_PRICING"
    Public Const PurchaseCredit As String = "PURCHASE_CREDIT"
    Public Const PurchaseOrder As String = "PURCHASE_ORDER"
    Public Const Tax_Defaults As String = "TAX_DEFAULTS"
    Public Const WMS_Defaults As String = "WMS_GEN_DEFAULTS"

End Class
