' Declares plain data holders for purchase requests and their lines, and for request-to-order
' records and their lines, using public fields and no methods. A request keeps its lines in an
' array and its receiver address as an embedded object. A request-to-order keeps its own line
' array, and each of those lines refers back to a purchase request line by ID.
Imports System.Data.SqlClient
Imports ICS_Security.ICS_Security
Imports CentralHandlerLibrary.CentralHandler
Imports DBConnector
Imports SystemPublicInterface.SystemPublicInterface
Imports ClientSpecificInterface.ClientSpecificInterface

Public Class cls_PurchaseRequest
    Public ID As Long
    Public RequestNo As String = ""
    Public RequestTypeID As Long
    Public Reference As String = ""
    Public PrincipalID As Long
    Public WarehouseID As Long
    Public ReceiverManFlag As Integer
    Public ReceiverName As String = ""
    Public ReceiverAddressID As Long
    Public ReceiverContact As String = ""
    Public ReceiverTelephone As String = ""
    Public RequiredDate As Date
    Public PrintedFlag As Integer
    Public StatusID As Long
    Public RequestNotes As String = ""
    Public RequestDate As Date
    ''' <summary>
    ''' EmergencyFlag starts as No, so a new request is non-emergency until it is set.
    ''' </summary>
    Public EmergencyFlag As YesNoType = YesNoType.No
    Public EmergencyReasonID As Long
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public ApprovedByID As Long
    Public ApprovedDate As Date
    Public LastUpdatedByID As Long
    Public LastUpdated As Date
    ''' <summary>
    ''' PurchaseRequestLines is not initialised, so it stays Nothing until a caller assigns an
    ''' array, unlike RequestToOrderLines below.
    ''' </summary>
    Public PurchaseRequestLines() As cls_PurchaseRequestLine
    ''' <summary>
    ''' ReceiverAddress is created with the request, so a new instance never has it as Nothing.
    ''' </summary>
    Public ReceiverAddress As New cls_Address

    Public _IsSundry As Boolean = False

End Class
Public Class cls_PurchaseRequestLine

    Public ID As Long
    Public LineNumber As String = ""
    Public PurchaseRequestID As Long
    Public WarehouseID As Long
    Public ProductID As Long
    Public ProductDesc As String = ""
    Public ProductUOMID As Long
    Public QtyRequested As Double
    Public SOHQtyRequested As Double
    Public QtyApproved As Double
    Public SOHQtyApproved As Double
    Public RequiredDate As Date
    Public ApprovedDate As Date
    Public ApprovedByID As Long
    Public LineStatusID As Long
    Public PurchaseOrderID As Long
    Public UnitCost As Double
    Public LineExtendedCost As Double
    Public TaxID As Long
    Public Tax As Double
    Public LineTotal As Double
    Public Notes As String = ""

    Public _IsDeleted As Boolean = False

End Class


Public Class cls_PurchaseRequestToOrder

    Public ID As Long
    Public RequestToOrderNo As String = ""
    Public SupplierID As Long
    Public RequestTypeID As Long
    Public WarehouseID As Long
    Public PrincipalID As Long
    Public UserID As Long
    Public LastUpdated As Date
    Public ProductID As Long
    Public ProductGroupID As Long
    Public ProductTypeID As Long
    Public ReportGroupID As Long
    ''' <summary>
    ''' Starts as an empty array, so code can loop over it or read its Length without a Nothing
    ''' check.
    ''' </summary>
    Public RequestToOrderLines() As cls_PurchaseRequestToOrderLine = New cls_PurchaseRequestToOrderLine() {}

End Class


Public Class cls_PurchaseRequestToOrderLine

    Public ID As Long
    Public RequestToOrderID As Long
    Public PurchaseRequestLineID As Long
    Public SupplierID As Long
    Public PurchaseUOMID As Long
    ''' <summary>
    ''' CostPrice is Decimal while the request line's cost fields are Double, so copying between
    ''' them needs a conversion.
    ''' </summary>
    Public CostPrice As Decimal


End Class
