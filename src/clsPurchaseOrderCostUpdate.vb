' Holds a purchase order cost update as plain data. It has a header with audit and status fields,
' plus two lists of child charges: one at header level and one per purchase order line. Both child
' classes point back to the header through PurchaseOrderCostUpdateID.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class cls_PurchaseOrderCostUpdate

    Public ID As Long
    Public UpdateNo As String = "" '-- read only
    Public CreatedByID As Long
    Public DateEntered As Date
    Public LastUserID As Long
    Public LastUpdated As Date
    Public StatusID As Long

    '-- No line entries for both ExtraCharges and LineExtraCharges, as they are in seperate tables (poly classes)
    '-- Lists of objects, not arrays.
    Public ExtraCharges As New List(Of cls_PurchaseOrderCostUpdateExtraCharges)
    ''' <summary>
    ''' Both lists are created along with the header, so a new object starts with empty lists rather
    ''' than Nothing.
    ''' </summary>
    Public LineExtraCharges As New List(Of cls_PurchaseOrderCostUpdateLineExtraCharge)

End Class

'----------------------------------------------------------------------------
'   cls_PurchaseOrderCostUpdateExtraCharges
'----------------------------------------------------------------------------

Public Class cls_PurchaseOrderCostUpdateExtraCharges

    Public ID As Long
    Public PurchaseOrderCostUpdateID As Long '--parentID
    Public CreditorInvoiceID As Long
    Public ExtraChargeID As Long
    Public ChargeAmount As Double
    Public ApportionMethodID As Long

End Class

'----------------------------------------------------------------------------
'   cls_PurchaseOrderCostUpdateLineExtraCharge
'----------------------------------------------------------------------------

Public Class cls_PurchaseOrderCostUpdateLineExtraCharge

    Public ID As Long
    Public PurchaseOrderCostUpdateID As Long '--parent
    Public PurchaseOrderLineID As Long
    Public PurchaseOrderID As Long
    Public ProductCost As Double
    Public ExtraChargeID As Long
    ''' <summary>
    ''' Defaults to No, so a new line charge is not marked as manually overridden until a caller
    ''' sets it.
    ''' </summary>
    Public ManualOverrideFlag As YesNoType = YesNoType.No
    Public ProductCostPerc As Double
    '-- extra fields
    Public _ProductID As Long
    Public _LocalExtendedCost As Decimal

End Class
