' Data holders for a run sheet and its child records: lines, fuel links, idle times, incidentals
' and a shipment. Children point back through RunsheetID, except the shipment, which uses
' LoadRunsheetID. The parent creates its Manifest and RunsheetShipment objects up front but leaves
' the five child arrays as Nothing until assigned. Fuel, incidental and line records carry an
' _IsDeleted flag that marks removal in memory without dropping the object from its array.
Imports System.Web

''' <summary>
''' Each ID reference here (manifest, customer, terminals, shift, approver, status) has matching
''' underscore Code and Description fields further down for display alongside the numeric key.
''' </summary>
Public Class cls_RunSheet
    Public ID As Long
    Public RunsheetNo As String = ""
    Public ManifestID As Long
    Public CustomerID As Long
    Public Loading As e_RSLoading
    Public LoadingTerminalID As Long
    Public LoadingNo As String = ""
    Public LoadVolume As Long
    ''' <summary>
    ''' DateTime fields that are never assigned hold DateTime.MinValue, so callers must treat that
    ''' value as "not recorded".
    ''' </summary>
    Public DepartDepotTime As DateTime
    Public ArriveTermTime As DateTime
    Public LoadTicketTime As DateTime
    Public StartLoadTime As DateTime
    Public EndLoadTime As DateTime
    Public DeliverTicketTime As DateTime
    Public DepartTerminalTime As DateTime
    Public ReturnDepotTime As DateTime
    ''' <summary>
    ''' Manual odometer readings are kept separate from the GPS readings below, so the two sets can
    ''' differ for the same trip.
    ''' </summary>
    Public DepartDepotOdo As Integer
    Public ArriveTerminalOdo As Integer
    Public DepartTerminalOdo As Integer
    Public ReturnDepotOdo As Integer
    Public ReturnTerminalID As Long
    Public ShiftID As Long
    Public Remarks As String = ""
    Public ApprovedID As Long
    Public StartTime As DateTime
    Public EndTime As DateTime
    Public NormalTime As Integer
    Public OverTime As Integer
    Public RouteDistance As Integer
    Public ActualDistance As Integer
    ''' <summary>
    ''' GPS times and odometer values sit beside the manually entered ones; none of these fields
    ''' derives one set from the other.
    ''' </summary>
    Public GPSDepartDepotTime As DateTime
    Public GPSArriveTermTime As DateTime
    Public GPSDepartTerminalTime As DateTime
    Public GPSReturnDepotTime As DateTime
    Public GPSDepartTollOdo As Integer
    Public GPSArriveTerminalOdo As Integer
    Public GPSDepartTerminalOdo As Integer
    Public GPSReturnTollOdo As Integer
    Public StatusID As Long
    Public LastUpdated As DateTime
    Public CreatedUserID As Long
    Public LastUserID As Long
    Public OperatingDepotID As Long
    ''' <summary>
    ''' TimeToTerminal and TicketWaitTime are strings rather than TimeSpan values, so any time
    ''' arithmetic needs parsing first.
    ''' </summary>
    Public TimeToTerminal As String = ""
    Public KMToTerminal As Integer
    Public TicketWaitTime As String = ""
    Public GPSActual As Integer
    Public DriverPaymentType As Integer

    ''' <summary>
    ''' Manifest and RunsheetShipment exist as soon as the run sheet is created; the arrays that
    ''' follow stay Nothing until assigned and must be checked before looping.
    ''' </summary>
    Public Manifest As New cls_TMS_Manifest
    Public RunsheetLines As cls_RunsheetLine()
    Public RunsheetFuel As cls_RunsheetFuel()
    Public FuelTransaction As cls_TMS_FuelTransaction()
    Public RunsheetIdleTime As cls_RunsheetIdleTime()
    Public RunsheetIncidentals As cls_RunsheetIncidental()
    Public RunsheetShipment As cls_RunsheetShipment = New cls_RunsheetShipment


    Public _ManifestCode As String = ""
    Public _CustomerCode As String = ""
    Public _CustomerDescription As String = ""
    Public _LoadingTerminalCode As String = ""
    Public _LoadingTerminalDescription As String = ""
    Public _ReturnTerminalCode As String = ""
    Public _ReturnTerminalDescription As String = ""
    Public _ShiftCode As String = ""
    Public _ShiftDescription As String = ""
    Public _ApprovedCode As String = ""
    Public _ApprovedDescription As String = ""
    Public _StatusCode As String = ""
    Public _StatusDescription As String = ""

    Public _StatusNumericValue As Double
    Public _RefererenceIDSQL As String = ""
    ''' <summary>
    ''' Stored as Decimal while LoadVolume is a Long, so comparisons between the two involve a type
    ''' conversion.
    ''' </summary>
    Public _OriginalLoadVolume As Decimal = 0

    ' ************************************************************************
    '   NEW FIELDS DEVELOPER
    '   ATTENTION ! Please ensure these are registered in the table listing
    '   ************************************************************************
End Class

''' <summary>
''' Links a run sheet to a fuel transaction by ID; the two SQL_ string fields sit beside those
''' numeric IDs.
''' </summary>
Public Class cls_RunsheetFuel
    Public ID As Long
    Public RunsheetID As Long
    Public FuelTransactionID As Long
    Public _IsDeleted As Boolean

    Public SQL_RunsheetID As String = ""
    Public SQL_TransactionID As String = ""

    ' ************************************************************************
    '   NEW FIELDS DEVELOPER
    '   ATTENTION ! Please ensure these are registered in the table listing
    '   ************************************************************************
End Class

''' <summary>
''' One idle period on a run sheet, with stop and restart times, the odometer at the stop, and a
''' reason given both as an ID and as text.
''' </summary>
Public Class cls_RunsheetIdleTime
    Public ID As Long
    Public RunsheetID As Long
    Public Description As String = ""
    Public StopTime As DateTime
    Public StartTime As DateTime
    Public ReasonID As Long
    Public ReasonDesc As String = ""
    Public OdometerStop As Integer
    ' ************************************************************************
    '   NEW FIELDS DEVELOPER
    '   ATTENTION ! Please ensure these are registered in the table listing
    '   ************************************************************************
End Class

''' <summary>
''' Links a run sheet to an incidental by ID; the Incidental object is created with the link, so it
''' is never Nothing when the link is new.
''' </summary>
Public Class cls_RunsheetIncidental
    Public ID As Long
    Public RunsheetID As Long
    Public IncidentalID As Long

    Public Incidental As New cls_TMS_Incidental
    Public _IsDeleted As Boolean

    ' ************************************************************************
    '   NEW FIELDS DEVELOPER
    '   ATTENTION ! Please ensure these are registered in the table listing
    '   ************************************************************************
End Class

''' <summary>
''' One stop or shipment line on a run sheet; distances use mixed types (Double for KM readings,
''' Long for standard KM, Integer for odometers), so values must be converted before comparison.
''' </summary>
Public Class cls_RunsheetLine
    Public ID As Long
    Public RunsheetID As Long
    Public ShipmentNo As String = ""
    Public ReturnVolume As Integer
    Public ReturnReasonID As Long
    Public OdoAtCustomer As Integer
    Public OdoFromCustomer As Integer
    Public ArriveTime As DateTime
    Public ContactBeforeTime As DateTime
    Public StartUnloadingTime As DateTime
    Public EndUnloadingTime As DateTime
    Public ContactAfterTime As DateTime
    Public DepartTime As DateTime
    Public Distance As Integer
    Public ConsignmentLineID As Long
    Public ConsignmentID As Long
    Public ProductTypeID As Long
    Public ArrivalKM As Double
    Public DepartKM As Double
    Public StdArriveKM As Long
    Public StdDepartKM As Long
    Public GPSArrivalTime As DateTime
    Public GPSArrivalKM As Double
    Public GPSDepartTime As DateTime
    Public GPSDepartKM As Double
    Public TimeToCust As String = ""
    Public UnloadWaitTime As String = ""
    Public ArriveNextCustomer As DateTime
    Public TimeFromCustomer As String = ""
    Public ArriveNextCustomerOdo As Integer
    Public KMFromCustomer As Integer
    Public GPSTimeToCust As String = ""
    Public GPSUnloadWaitTime As String = ""
    Public GPSArriveNextCustomer As DateTime
    Public GPSTimeFromCustomer As String = ""

    ''' <summary>
    ''' Set to False explicitly, which matches the Boolean default used by the other _IsDeleted
    ''' flags.
    ''' </summary>
    Public _IsDeleted As Boolean = False
    Public LoadVolume As Double
    Public CommodityID As Long
    Public FreightTypeID As Long
    Public CustomerID As Long

    Public _ProductTypeCode As String = ""
    Public _ProductTypeDescription As String = ""
    Public _ReturnReasonCode As String = ""
    Public _ReturnReasonDesc As String = ""
    Public _CustomerCode As String = ""
    Public _CustomerName As String = ""


    ' ************************************************************************
    '   NEW FIELDS DEVELOPER
    '   ATTENTION ! Please ensure these are registered in the table listing
    '   ************************************************************************
End Class

''' <summary>
''' Shipment loaded on a run sheet; the _Original fields sit beside ShipmentNo and the load and
''' unload volumes with matching types, so each pair can be compared directly.
''' </summary>
Public Class cls_RunsheetShipment
    Public ID As Long
    Public ShipmentNo As String = ""
    Public LoadRunsheetID As Long
    Public LoadVolume As Double
    Public UnloadVolume As Double

    Public _OriginalShipmentNo As String = ""
    Public _OriginalLoadVolume As Double
    Public _OriginalUnloadVolume As Double

End Class
