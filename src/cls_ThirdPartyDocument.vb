' Holds one third-party document: invoice identity, bill-to and destination details, notes, totals
' and its lines. It carries data only, with no behaviour of its own. SaveThirdPartyDocumentLines
' copies this document's ID into each line before saving.
Imports DBConnector
Imports ICS_Enums

Public Class cls_ThirdPartyDocument


    ''' <summary>
    ''' Passed to each line as ThirdPartyDocumentID, so it must be set before the lines are saved.
    ''' </summary>
    Public ID As Long
    Public DocumentStorageCatID As Long
    Public InvoiceNumber As String = ""
    Public InvoiceDate As Date
    Public OurDocReferenceType As Long
    Public OurDocReferenceID As Long
    Public OurDebtorID As Long
    Public Warehouse As String = ""
    Public BillToAccount As String = ""
    Public Carrier As String = ""
    Public OrderNumber As String = ""
    Public SalesRep As String = ""
    Public PaymentTerms As String = ""
    Public DueDateText As String = ""
    Public BillToName As String = ""
    Public BillToAddressID As Long
    Public BillToContactName As String = ""
    Public BillToTelephoneNo As String = ""
    Public DestinationName As String = ""
    Public DestinationAddressID As Long
    Public HeaderNote As String = ""
    Public FooterNote As String = ""
    Public CreatePDF As Integer
    Public LinkedToDocReference As Integer
    Public Currency As String = ""
    Public DiscountPercent As Double
    Public DiscountTotal As Double
    Public SubTotal As Double
    Public TaxTotal As Double
    Public TotalAmount As Double
    ''' <summary>
    ''' New documents start as active.
    ''' </summary>
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As Date
    Public DateCreated As Date
    ''' <summary>
    ''' Created empty rather than Nothing, so SaveThirdPartyDocumentLines returns False only if the
    ''' list is set to Nothing.
    ''' </summary>
    Public ThirdPartyDocumentLines As New List(Of cls_ThirdPartyDocumentLine)
    Public BillToAddress As New cls_Address
    Public DestinationAddress As New cls_Address

End Class
