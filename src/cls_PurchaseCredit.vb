' Holds one purchase credit header as public fields, together with its lines, extra charges,
' package links and related address, customer and supplier objects.
' clsPurchaseCreditPackage.SavePurchaseCreditPackages reads ID, StatusID and PackageLines from it,
' writing ID onto each package line and the new row IDs back into PackageLines. String fields
' start empty and the flag fields start at fixed YesNoType values, so a new instance has no
' Nothing strings.
Imports DBConnector

Public Class cls_PurchaseCredit
    Public ID As Long
    Public CreditNo As String = ""
    Public ChargedID As Long
    Public Charged As ePurchaseCreditCharged = ePurchaseCreditCharged.Customer
    Public ReasonID As Long
    ''' <summary>
    ''' Compared with the ID looked up for the Despatched status, so it holds a status row ID rather
    ''' than an ePurchaseCreditStatus value.
    ''' </summary>
    Public StatusID As Long
    Public FinancialStatusID As Long
    Public PrincipalID As Long
    Public WarehouseID As Long
    Public PurchaseOrderID As Long
    Public SupplierID As Long
    Public Reference As String = ""
    Public ReceiverManFlag As YesNoType = YesNoType.No
    Public ReceiverID As Long
    Public ReceiverName As String = ""
    Public ReceiverAddressID As Long
    Public ReceiverContactName As String = ""
    Public ReceiverTelephoneNo As String = ""
    Public ReceiverAreaID As Long
    Public CreditDate As Date
    Public DespatchDate As Date
    Public InvoiceDate As Date
    Public DeliverByDate As Date
    Public AllowEarlyFlag As YesNoType = YesNoType.Yes
    Public Instructions As String = ""
    Public CarrierID As Long
    Public ConsignmentRef As String = ""
    Public Notes As String = ""
    Public DespatchNotes As String = ""
    Public SubTotal As Double
    Public TotalExtraCharges As Double
    Public Tax As Double
    Public TotalAmount As Double
    Public EnteredByID As Long
    Public RequestedByID As Long
    Public AcceptedByID As Long
    Public DespatchedByID As Long
    Public LastUpdatedByID As Long
    Public LastUpdated As Date
    Public InvoiceID As Long
    Public RequestPrinted As YesNoType = YesNoType.No
    Public PickingSlipPrinted As YesNoType = YesNoType.No
    Public DespatchDocketPrinted As YesNoType = YesNoType.No

    ''' <summary>
    ''' The two arrays start as Nothing, unlike PackageLines and ReceiverAddress, which are created
    ''' with the object.
    ''' </summary>
    Public PurchaseCreditLines() As cls_PurchaseCreditLine
    Public PurchaseCreditExtraCharges() As cls_PurchaseCreditExtraCharges
    Public PackageLines As New List(Of cls_PurchaseCreditPackage)
    Public ReceiverAddress As New cls_Address
    Public Customer As cls_Debtor
    Public Supplier As cls_Creditor
    Public _IsDespatch As Boolean
    Public _WarehouseSingleBin As Boolean
    Public _WarehouseInStocktake As Boolean = False
    Public _OrigStatusID As Long
End Class
