' Plain data holders for subcontractor payments with no behaviour of their own. A header carries
' the payment totals and an array of detail rows, each tied back through
' SubcontractorPaymentHeaderID. A separate parameter set holds the GL location and account IDs
' used when distributing tax, discount, delivery, pickup and linehaul amounts.
Imports DBConnector
''' <summary>
''' Will hold details on Supplier Payments on the Sub-Contactor Application
''' </summary>
Public Class cls_SubcontractorPaymentDetail
    Public ID As Long
    Public SubcontractorPaymentHeaderID As Long
    Public WorkingDate As Date
    Public WorkingHours As Double
    Public HourlyRate As Double
    Public TypeID As Long
    ''' <summary>
    ''' e.g. Delivery/Pickup
    ''' </summary>
    Public LineNotes As String = ""
    ''' <summary>
    ''' Held as text, unlike the numeric hours and rate, so it must be converted before any
    ''' arithmetic.
    ''' </summary>
    Public LineTotalCost As String = ""
    Public Override As YesNoType
End Class

Public Class cls_SubcontractorGLDistributionParameters
    ''' <summary>
    ''' Every ID defaults to 0 until it is assigned.
    ''' </summary>
    Public GLLocationID_Tax As Long = 0
    Public GLAccountID_Tax As Long = 0
    Public GLLocationID_Disc As Long = 0
    Public GLAccountID_Disc As Long = 0

    Public GLAccountID_Delivery As Long = 0
    Public GLAccountID_Pickup As Long = 0
    Public BASCategoryID As Long = 0

    Public GLAccountID_LinehaulSubcontractor As Long = 0
    Public GLAccountID_LinehaulAdminFee As Long = 0

End Class

Public Class cls_SubcontractorPaymentHeader
    Public ID As Long
    Public PaymentNo As String = ""
    Public PaymentDate As Date
    Public SubcontractorID As Long
    ''' <summary>
    ''' Decimal here, while the detail's HourlyRate is Double, so copying between them converts
    ''' types.
    ''' </summary>
    Public HourlyRate As Decimal
    Public Notes As String = ""

    Public TotalDeliveryHours As Decimal
    Public TotalPickupHours As Decimal
    Public TotalDeliveryCost As Decimal
    Public TotalPickupCost As Decimal

    Public StatusID As Long
    Public GLLocationID As Long

    Public CreatedBy As Long
    Public LastUpdatedBy As Long
    Public CreatedDate As Date
    Public LastUpdated As Date
    Public Printed As YesNoType = 0

    Public NetAmount As Decimal
    Public TotalTax As Decimal
    Public TotalAmount As Decimal

    ''' <summary>
    ''' Stays Nothing until assigned, so check it before iterating.
    ''' </summary>
    Public Detail() As cls_SubcontractorPaymentDetail
End Class
