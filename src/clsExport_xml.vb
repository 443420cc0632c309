' Defines the layout of a consignment XML export for XmlSerializer. A root Consignments element
' holds repeated Consignment elements directly. Each Consignment carries nested Customer, Sender
' and Receiver elements and two wrapped lists: Consignment_Lines and Extra_Charges. Every value is
' a public field, which XmlSerializer writes as a child element named after the field, so renaming
' a field changes the output. Most values are Strings, so whoever fills them decides how dates and
' amounts are formatted.
Imports System.Xml.Serialization

''' <summary>
''' XmlType names this type "Consignment". Inside clsXMLConsignments the XmlElement attribute gives
''' the same element name.
''' </summary>
<System.Xml.Serialization.XmlType("Consignment")> _
Public Class clsXMLConsignment
    Public ConsignmentNo As String
    Public Reference As String
    Public ConsignmentDate As String
    Public PickupDate As String
    Public DeliveryDate As String
    ''' <summary>
    ''' Initialised to empty strings so they are always written as empty elements. String fields
    ''' left as Nothing are left out of the XML.
    ''' </summary>
    Public DeliveryTimeFrom As String = ""
    Public DeliveryTimeTo As String = ""
    Public Instructions As String
    Public CustomerReference As String
    Public Notes As String
    Public TransportMode As String
    Public AutoPickup As String
    Public AutoDelivery As String
    Public FinancialStatus As String
    Public OperationalStatus As String
    Public FreightType As String
    Public ManifestReferenceNo As String
    Public Category As String
    Public ConsignmentSubTotal As String
    Public OverrideConsignmentSubTotal As String
    Public ChargeType As String
    Public JobReference As String = ""
    Public Customer As clsXMLConsignmentCustomer
    Public Sender As clsXMLConsignmentSender
    Public Receiver As clsXMLConsignmentReceiver

    ''' <summary>
    ''' The ArrayList is untyped. XmlArrayItem declares clsXMLConsignmentLine as the item type, and
    ''' XmlSerializer fails on items of any other type.
    ''' </summary>
    <System.Xml.Serialization.XmlArray("Consignment_Lines"), System.Xml.Serialization.XmlArrayItem("Line", GetType(clsXMLConsignmentLine))> _
    Public ConsignmentLinesList As New ArrayList

    ''' <summary>
    ''' Serialised as an Extra_Charges wrapper holding one ExtraCharge element per entry.
    ''' </summary>
    <System.Xml.Serialization.XmlArray("Extra_Charges"), System.Xml.Serialization.XmlArrayItem("ExtraCharge", GetType(clsXMLConsignmentExtraCharges))> _
    Public extraChargesList As New ArrayList

    Public Item_Barcode_Format As String
End Class

Public Class clsXMLConsignmentCustomer
    Public Code As String
    Public Name As String
    Public Address As String
    Public Suburb_Code As String
    Public Suburb_Name As String
    Public State_Code As String
    Public State_Name As String
    Public Post_Code As String
    Public Country_Code As String
    Public Country_Name As String
    Public ContactName As String
End Class
Public Class clsXMLConsignmentExtraCharges
    Private LineNoField As Long
    Private CodeField As String
    Private DescriptionField As String
    Private QuantityField As Decimal
    Private RatesField As Decimal
    Private TotalField As Decimal
    Private OverrideField As String
End Class
Public Class clsXMLConsignmentLine

    ''' <summary>
    ''' Numeric fields are value types, so they are always written, as 0 when left unset.
    ''' </summary>
    Public LineNo As Long
    Public Reference As String
    Public Description As String
    Public CommodityCode As String
    Public Comment As String
    Public Quantity_Item As Decimal
    Public Quantity_Pallet As Decimal
    Public Weight As Decimal
    Public Weight_ForFirstLineOnly As Integer
    Public Length As Decimal
    Public Length_ForFirstLineOnly As Integer
    Public Width As Decimal
    Public Width_ForFirstLineOnly As Integer
    Public Height As Decimal
    Public Height_ForFirstLineOnly As Integer
    Public Cubic_Metres As Decimal
    Public Cubic_ForFirstLineOnly As Integer
    Public Line_FreightType As String
    Public Line_UNCode As String
    Public Line_DG_Shipping_Desc As String
    Public Line_DGClass As String
    Public Line_DGPackGroup As String
End Class
Public Class clsXMLConsignmentReceiver
    ''' <summary>
    ''' Always written, and written as 0 unless set.
    ''' </summary>
    Public ManualAddress As Integer
    Public Code As String
    Public Name As String
    Public Address As String
    Public Suburb_Code As String
    Public Suburb_Name As String
    Public State_Code As String
    Public State_Name As String
    Public Post_Code As String
    Public Country_Code As String
    Public Country_Name As String
    Public ContactName As String
    Public ContactPhoneNo As String
    Public Area_Code As String
End Class

''' <summary>
''' Root element of the exported document.
''' </summary>
<System.Xml.Serialization.XmlRoot("Consignments")> _
Public Class clsXMLConsignments
    ''' <summary>
    ''' XmlElement on a List writes each consignment directly under the root, with no wrapper
    ''' element.
    ''' </summary>
    <System.Xml.Serialization.XmlElement("Consignment")> _
    Public ConsignmentList As New List(Of clsXMLConsignment)

End Class

Public Class clsXMLConsignmentSender
    Public ManualAddress As Integer
    Public Code As String
    Public Name As String
    Public Address As String
    Public Suburb_Code As String
    Public Suburb_Name As String
    ''' <summary>
    ''' These elements come out as State_CodeField and ContactPhoneNoField, unlike the State_Code
    ''' and ContactPhoneNo names used by the receiver.
    ''' </summary>
    Public State_CodeField As String
    Public State_Name As String
    Public Post_Code As String
    Public Country_Code As String
    Public Country_Name As String
    Public ContactName As String
    Public ContactPhoneNoField As String
    Public Area_Code As String
End Class
