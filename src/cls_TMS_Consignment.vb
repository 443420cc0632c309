' Holds one consignment's header fields and its child collections: lines, extra charges, costs,
' pallets, containers and deleted-line IDs. It also holds temporary values used for reporting,
' saving and manifest creation. Cubic, weight, item and pallet totals are all summed from
' ConsignmentLines, and GetTotalWeight calls GetTotalCubic when it averages cubic conversions. The
' IsQuote property pushes its flag onto every line each time it is read or written. Clone gives
' the copy its own arrays and lists, but the copy still points at the same element objects. Two
' shared properties decide which status changes are allowed.
Imports DBConnector
Imports System.Xml.Serialization

Public Class cls_TMS_Consignment
	Implements ICloneable

#Region "Properties/Variables as Table Fields"
	Public ID As Long
	Public Consignment_Number As String = ""
	Public Consignment_Reference As String = ""
	Public Consignment_Date As Date
	Public DebtorID As Long
	Public CustomerReference As String = ""
	Public SenderID As Long
	Public SenderAddressID As Long
	Public SenderManAddress As Integer = 1
	Public SenderName As String = ""
	Public SenderContactName As String = ""
	Public SenderTelephoneNo As String = ""
	Public SenderAreaID As Long
	Public PickupFlag As Integer
	Public PickupDate As Date
	Public PickupTimeFrom As Date
	Public PickupTimeTo As Date
	Public ActualPickupDate As Date
	Public ReceiverID As Long
	Public ReceiverAddressID As Long
	Public ReceiverManAddress As Integer = 1
	Public ReceiverName As String = ""
	Public ReceiverContactName As String = ""
	Public ReceiverTelephoneNo As String = ""
	Public ReceiverAreaID As Long
	Public DeliveryFlag As Integer
	Public DeliveryDate As Date
	Public DeliveryTimeFrom As Date
	Public DeliveryTimeTo As Date
	Public ActualDeliveryDate As Date
	Public ActualDeliveryTime As Date
	Public FinancialStatusID As Long
	Public PhysicalStatusID As Long
	Public Instructions As String = ""
	Public FreightTypeID As Long
	Public SalesmanID As Long
	Public PODRequiredFlag As Integer
	Public TransportModeID As Long
	Public HeaderFreightTypeID As Long
	Public ChargeZoneID As Long
	Public EnteredByID As Long
	Public DGClassID As Long
	Public DGSubClassID As Long
	Public DGUNIDNumber As String = ""
	Public DGShippingDesc As String = ""
	Public DGPackGroupID As Long
	Public SubTotal As Decimal
       Public OverrideSubTotal As YesNoType = YesNoType.No
       Public OrgSubTotal As Decimal
	Public ExtraCharges As Decimal
	Public Tax As Decimal
	Public Total As Decimal
	Public Note As String = ""
	Public InsurerOfGoods As String = ""
	Public InsuredValue As Double
	Public LastUpdated As Date
	Public LastUserID As Long
	Public User As String = ""		'only used for returning
	Public DateEntered As Date
	Public AutoPickup As Integer
	Public AutoDelivery As Integer
	Public CubicWeight As Double
	Public ChargeWeight As Double
	Public CubicOnForwardWeight As Double
	Public ChargeOnForwardWeight As Double
	Public CustomerOrderID As Long
	Public ConsignImported As Integer
	Public AcceptedByCustomer As YesNoType = YesNoType.No
	Public ConsignmentID As Long
	Public InvoiceID As Long
	Public CNQuoteID As Long
	Public WebUserID As Long
	Public CustomerName As String = ""
	Public CustomerAddress As String = ""
	Public CustomerContactName As String = ""
	Public CustomerManAddress As Integer = 0
	Public Forwarding_PreforwarderID As Long
	Public Forwarding_OnforwarderID As Long
	''' <summary>
	''' These two references have no initializer, so they start as Nothing, unlike the other string
	''' fields, which start as an empty string.
	''' </summary>
	Public Forwarding_PreforwardingReference As String
	Public Forwarding_OnforwardingReference As String
	Public PricingDetail As String = ""
	Public PrintedFlag As Integer
	Public PrintDate As Date
	Public PrintCount As Integer
       ''' <summary>
       ''' Each instance gets its own StringBuilder here, but Clone does not replace it, so a clone
       ''' appends to the same builder as the original.
       ''' </summary>
       Public ExtraChargeCalcDescription As New Text.StringBuilder
       Public ExtraChargesPricedOK As YesNoType = YesNoType.No
       Public ConsignmentCalcDescription As New Text.StringBuilder
       Public PricedOK As YesNoType = YesNoType.No
       Public ZeroCostConsignment As YesNoType = YesNoType.No
       Public BookInFlag As YesNoType = YesNoType.No
       Public IsConsolidatedChild As YesNoType = YesNoType.No
       Public IsConsolidatedParent As YesNoType = YesNoType.No
	Public ConsolidatedParentID As Long
	Public CategoryID As Long
       Public IsDamaged As YesNoType = YesNoType.No
       Public IsShort As YesNoType = YesNoType.No
       Public IsLate As YesNoType = YesNoType.No
       Public IsSpecialRequirements As YesNoType = YesNoType.No
       Public ReturnRequestID As Long
	Public SubcontractorID As Long
	Public PickupDepotID As Long
	Public DeliveryDepotID As Long
	Public Job_Reference As String = ""
	Public StockOrderID As Long
	Public ChargeTypeID As Long
       Public EDIResponseRequired As YesNoType = YesNoType.No
       Public TransitDays As Decimal = 0
       Public LabelPrintCount As Integer
       Public IsOversizeLoad As YesNoType = YesNoType.No
       Public AssignedToID As Long
       Public IsHandUnload As YesNoType = YesNoType.No
       Public IsTailLift As YesNoType = YesNoType.No
       Public IsPhoneCall As YesNoType = YesNoType.No
       Public IsChepTransfer As YesNoType = YesNoType.No
       Public IsTimeslot As YesNoType = YesNoType.No
       Public IsPickupBooking As YesNoType = YesNoType.No
       Public LoadInterfaced As YesNoType = YesNoType.No
       Public LoadInterfacedDate As Date
       Public PickupAttempts As Integer
       Public PalletPickUpForConsignmentID As Long = 0
       Public PODID As Long
       Public RequiresPreDelivery As YesNoType = YesNoType.No
       Public PreDeliveryCompleted As YesNoType = YesNoType.No
       Public PreDeliveryBookinDate As Date
       Public PreDeliveryRejected As YesNoType = YesNoType.No
	Public DirectDeliveryFlag As YesNoType = YesNoType.No
	Public PickupArrivedDate As Date
       Public PickupArrivedUserID As Long
       Public ConsignmentPickupOptionID As Long
       Public TotalWeight As Decimal
       Public TotalItems As Integer
       Public TotalCostWeight As Decimal
       Public TotalCost As Double
       Public DestinationArrivedDate As Date
       Public DestinationArrivedUserID As Long
       Public DestinationDeliveredDate As Date
       Public DestinationDeliveredUserID As Long
       Public LocalPackage As Integer
       Public PODImageFilename As String = ""
       Public ContainerPickupSenderID As Long
       Public ContainerPickupDirectFlag As YesNoType = YesNoType.No
       Public ContainerDropOffReceiverID As Long
       Public ContainerDropOffDirectFlag As YesNoType = YesNoType.No
       Public SenderResidentialFlag As YesNoType = YesNoType.No
       Public ReceiverResidentialFlag As YesNoType = YesNoType.No

#End Region

#Region "Properties/Variables as Objects"
	''' <summary>
	''' These object fields are created per instance but are copied by reference in Clone, so a
	''' clone and its original share the same address and debtor objects.
	''' </summary>
	Public SenderAddress As New cls_Address
	Public ReceiverAddress As New cls_Address
       Public Customer As New cls_Debtor
       ''' <summary>
       ''' The constructor sets this to an empty array rather than Nothing, but the methods below
       ''' still check for Nothing before use.
       ''' </summary>
       Public ConsignmentLines() As cls_TMS_ConsignmentLine
       Public ExtraChargeLines() As cls_TMS_ConsignmentExtraCharges
       Public ConsignmentCosts As New cls_TMS_ConsignmentCost
       ''' <summary>
       ''' Deleted line IDs are kept as an array, while deleted item line IDs below use a List;
       ''' Clone copies both.
       ''' </summary>
       Public DeletedLines() As Long
       Public DeletedItemLines As New List(Of Long)
       Public PalletDetail As New List(Of cls_TMS_ConsignmentPallet)
       Public ContainerLines As New List(Of cls_TMS_ConsignmentContainer)      'grid
       ''' <summary>
       ''' Setting this public field directly skips SetLineQuoteValues, so the lines only pick up
       ''' the new value the next time IsQuote is read or SetLineQuoteValues is called.
       ''' </summary>
       Public _IsQuote As Boolean = False        'determines if line prices included in consign total
       ''' <summary>
       ''' Both the getter and the setter rewrite _IsQuote on every line, so even reading this
       ''' property changes line state.
       ''' </summary>
       Public Property IsQuote As Boolean
           Get
               SetLineQuoteValues()
               Return _IsQuote
           End Get
           Set(value As Boolean)
               _IsQuote = value
               SetLineQuoteValues()
           End Set
       End Property
       ''' <summary>
       ''' Copies the consignment's quote flag onto each line; it does nothing when ConsignmentLines
       ''' is Nothing and loops over a ToList snapshot of the array.
       ''' </summary>
       Public Sub SetLineQuoteValues()
           If ConsignmentLines Is Nothing = False Then
               For Each li As cls_TMS_ConsignmentLine In ConsignmentLines.ToList
                   li._IsQuote = _IsQuote
               Next
           End If
       End Sub
#End Region

       ''' <summary>
       ''' Empty arrays let Count, Sum and Clone work on a new consignment before any lines or
       ''' charges are added.
       ''' </summary>
       Public Sub New()
           ConsignmentLines = New cls_TMS_ConsignmentLine() {}
           ExtraChargeLines = New cls_TMS_ConsignmentExtraCharges() {}
           DeletedLines = New Long() {}
       End Sub

#Region "Financial Methods"

       ''' <summary>
       ''' Any negative commodity ID, including the default -1, sums every line; otherwise only
       ''' lines with that CommodityID count. For example, with line cubics 0.5 (commodity 3) and
       ''' 1.2 (commodity 7), GetTotalCubic(7) returns 1.2 and GetTotalCubic() returns 1.7. It
       ''' returns 0 when there are no lines.
       ''' </summary>
       Public Function GetTotalCubic(Optional ByVal lCommodityID As Long = -1) As Decimal
           If ConsignmentLines Is Nothing = False AndAlso ConsignmentLines.Count > 0 Then
               If lCommodityID < 0 Then
                   Return ConsignmentLines.Sum(Function(x) x.Cubic)
               Else
                   Return ConsignmentLines.Where(Function(cl) cl.CommodityID = lCommodityID).Sum(Function(x) x.Cubic)
               End If
           End If
           Return 0
       End Function

       'new cubic conversion?  work out if total cubic over new cubic weight > total weight and if so use new cubic weight
       Public Function GetTotalWeight(ByVal dicCubicConversionsByLine As Dictionary(Of Long, Decimal), Optional ByVal ePricingMethod As Integer = 0, Optional ByVal lCommodityID As Long = -1) As Decimal
           ' Stays 0 when there are no lines, or when a pricing method other than 0 to 3 is passed
           ' with a non-empty conversion dictionary.
           Dim decWeight As Decimal = 0
           ' With no conversions the pricing method is ignored, and the result is the plain sum of
           ' line weights, filtered by commodity when lCommodityID is 0 or more.
           If dicCubicConversionsByLine Is Nothing OrElse dicCubicConversionsByLine.Count = 0 Then
               If ConsignmentLines Is Nothing = False AndAlso ConsignmentLines.Count > 0 Then
                   If lCommodityID >= 0 Then
                       decWeight = ConsignmentLines.Where(Function(cl) cl.CommodityID = lCommodityID).Sum(Function(x) x.Weight)
                   Else
                       decWeight = ConsignmentLines.Sum(Function(x) x.Weight)
                   End If
               End If
           Else
               Select Case ePricingMethod
                   ' Methods 0, 1 and 2 compare each line separately: the line adds whichever is
                   ' larger, its cubic times its own conversion factor or its actual weight.
                   Case 0, 1, 2
                       If ConsignmentLines Is Nothing = False AndAlso ConsignmentLines.Count > 0 Then
                           For i As Integer = 0 To ConsignmentLines.Count - 1
                               Dim cl As cls_TMS_ConsignmentLine = ConsignmentLines(i)
                               ' Skipped lines still advance i, so dictionary keys always refer to
                               ' a line's position in the full array, not in the filtered set.
                               If lCommodityID >= 0 AndAlso cl.CommodityID <> lCommodityID Then Continue For
                               Dim decConvertedWeight As Decimal = 0
                               ' The dictionary is keyed by line index. A line with no entry gets
                               ' a converted weight of 0, so its actual weight is used. For
                               ' example, cubic 2 with factor 250 gives 500, which beats a weight
                               ' of 300, so 500 is added.
                               If dicCubicConversionsByLine.Keys.Contains(i) Then
                                   decConvertedWeight = cl.Cubic * dicCubicConversionsByLine(i)
                               End If
                               If decConvertedWeight > cl.Weight Then
                                   decWeight += decConvertedWeight
                               Else    'should be summing using new & old method 
                                   decWeight = decWeight + cl.Weight
                               End If
                           Next
                       End If
                   ' Method 3 works on totals instead of lines: it compares total cubic times the
                   ' average factor with total actual weight and takes the larger.
                   Case 3
                       Dim decOriginalWeight As Decimal = 0
                       If ConsignmentLines Is Nothing = False AndAlso ConsignmentLines.Count > 0 Then
                           If lCommodityID >= 0 Then
                               decOriginalWeight = ConsignmentLines.Where(Function(cl) cl.CommodityID = lCommodityID).Sum(Function(x) x.Weight)
                           Else
                               decOriginalWeight = ConsignmentLines.Sum(Function(x) x.Weight)
                           End If
                       End If

                       Dim decAveCubicConversion As Decimal = 0
                       ' The average uses every dictionary value, including the factors for lines
                       ' that the commodity filter excluded.
                       For Each decCubicConversion As Decimal In dicCubicConversionsByLine.Values
                           decAveCubicConversion += decCubicConversion
                       Next
                       ' Count is at least 1 in this branch, because the empty-dictionary case was
                       ' handled above. For example, factors 200 and 300 average to 250; total
                       ' cubic 1.6 then gives 400, which beats an actual weight of 350.
                       decAveCubicConversion = decAveCubicConversion / dicCubicConversionsByLine.Count
                       If GetTotalCubic(lCommodityID) * decAveCubicConversion > decOriginalWeight Then
                           decWeight = GetTotalCubic(lCommodityID) * decAveCubicConversion
                       Else
                           decWeight = decOriginalWeight
                       End If
               End Select


           End If
           Return decWeight
       End Function

       ''' <summary>
       ''' Sums Items across all lines, with no commodity filter; it returns 0 when there are no
       ''' lines.
       ''' </summary>
       Public Function GetTotalItems() As Integer
		If ConsignmentLines Is Nothing = False AndAlso ConsignmentLines.Count > 0 Then
			Return ConsignmentLines.Sum(Function(x) x.Items)
		End If
		Return 0
	End Function

       ''' <summary>
       ''' Sums Pallets across all lines; it returns 0 when there are no lines.
       ''' </summary>
       Public Function GetTotalPallets() As Integer
           If ConsignmentLines Is Nothing = False AndAlso ConsignmentLines.Count > 0 Then
               Return ConsignmentLines.Sum(Function(x) x.Pallets)
           End If
           Return 0
       End Function

#End Region

#Region "Helper Functions"

	'COPY on buttons
	Public Function Clone() As Object Implements System.ICloneable.Clone
		' MemberwiseClone copies every field, so reference fields point at the original's objects
		' until they are replaced below. Only the arrays and lists that follow are replaced.
		Dim tmp As cls_TMS_Consignment = CType(Me.MemberwiseClone, cls_TMS_Consignment)
           ' Array.Clone is shallow, so the new array holds the same line and extra charge
           ' objects. Adding or removing lines in the copy leaves the original alone, but editing
           ' a line changes both.
           tmp.ConsignmentLines = ConsignmentLines.Clone
           tmp.ExtraChargeLines = ExtraChargeLines.Clone
           tmp.ConsignmentCosts = ConsignmentCosts.Clone
           tmp.PalletDetail = New List(Of cls_TMS_ConsignmentPallet)
           ' The new lists give the copy independent membership, but the pallet, container and
           ' deleted ID entries are the same references or values as the original's.
           tmp.PalletDetail.AddRange(PalletDetail.ToArray)
		tmp.ContainerLines = New List(Of cls_TMS_ConsignmentContainer)
		tmp.ContainerLines.AddRange(ContainerLines)
		tmp.DeletedLines = DeletedLines.Clone
		tmp.DeletedItemLines = New List(Of Long)
		tmp.DeletedItemLines.AddRange(DeletedItemLines)
		Return tmp
	End Function

       ''' <summary>
       ''' Besides "no change", the only allowed move is to Cancelled. That needs an operational
       ''' status of Created, Required, ContainersRequired, Completed or Exception, and a financial
       ''' status of Cancelled, Entered, Quoted or Priced. For example, Completed with Invoiced
       ''' returns False, and Created with Priced returns True. Every other target status, including
       ''' Exception, returns False.
       ''' </summary>
       Public Shared ReadOnly Property CanChangeOperStatusTo(ByVal eCurrentOpStatus As eConsignOperStatus, ByVal eCurrentFinStatus As eConsignFinStatus, ByVal eDesiredNewStatus As eConsignOperStatus) As Boolean
           Get
               If eCurrentOpStatus = eDesiredNewStatus Then Return True 'nothing to change

               Select Case eDesiredNewStatus

                   Case eConsignOperStatus.Exception         'nothing can change to exception
                       Return False

                   Case eConsignOperStatus.Cancelled    'can cancel from exception/created/completed/required/container
                       Select Case eCurrentOpStatus
                           Case eConsignOperStatus.Created, eConsignOperStatus.Required, eConsignOperStatus.ContainersRequired, _
                                eConsignOperStatus.Completed, eConsignOperStatus.Exception
                               ' Even when the operational status allows cancelling, the financial
                               ' status can still block it.
                               Select Case eCurrentFinStatus
                                   Case eConsignFinStatus.Cancelled, eConsignFinStatus.Entered, eConsignFinStatus.Quoted, eConsignFinStatus.Priced

                                       Return True
                                   Case Else
                                       Return False
                               End Select

                           Case Else
                               Return False
                       End Select

                   Case Else
                       Return False
               End Select
           End Get
       End Property

       ''' <summary>
       ''' Besides "no change", only two moves are allowed: Entered or Quoted to Priced, and Priced
       ''' back to Quoted. Every other combination returns False.
       ''' </summary>
       Public Shared ReadOnly Property CanChangeFinStatusTo(ByVal eCurrentFinStatus As eConsignFinStatus, ByVal eDesiredNewStatus As eConsignFinStatus) As Boolean
           Get
               If eCurrentFinStatus = eDesiredNewStatus Then Return True 'nothing to change

               Select Case eDesiredNewStatus
                   Case eConsignFinStatus.Priced
                       Select Case eCurrentFinStatus
                           ' These statuses return False just as Case Else would; the list only
                           ' makes them explicit.
                           Case eConsignFinStatus.Ready, eConsignFinStatus.PreInvoice, eConsignFinStatus.Invoiced
                               Return False
                           Case eConsignFinStatus.Entered, eConsignFinStatus.Quoted
                               Return True
                           Case Else
                               Return False
                       End Select

                   Case eConsignFinStatus.Quoted
                       Select Case eCurrentFinStatus
                           Case eConsignFinStatus.Priced
                               Return True
                           Case Else
                               Return False
                       End Select

                   Case Else
                       Return False
               End Select
           End Get
       End Property

#End Region

#Region "Temp Properties/Variables for REPORTING Only"
	''' <summary>
	''' Fields in this region are extra working values carried on the object, separate from the
	''' table fields above.
	''' </summary>
	Public _Consignment_ReferenceSQL As String = ""
	Public _SenderAreaCode As String = ""
	Public _SenderAreaDescription As String = ""
	Public _SenderAreaIsPreforwarding As Boolean = False
	Public _SenderAreaPreForwarderID As Long
	Public _SenderAreaIsDepot As Boolean
       Public _SenderDirectDeliveryFlag As YesNoType

	Public _ReceiverAreaCode As String = ""
	Public _ReceiverAreaDescription As String = ""
	Public _ReceiverAreaIsOnforwarding As Boolean = False
	Public _ReceiverAreaOnForwarderID As Long
	Public _ReceiverAreaIsDepot As Boolean

       ''' <summary>
       ''' The operational status is held here as an enum value, alongside the PhysicalStatusID
       ''' field above; _PrevPhysicalStatusValue holds a second value of the same type.
       ''' </summary>
       Public _PhysicalStatusValue As eConsignOperStatus
       Public _PrevPhysicalStatusValue As eConsignOperStatus
       Public _OnforwardingSubTotal As Decimal = 0
       Public _PricedWeight As Decimal = 0
	''' <summary>
	''' These _Orig fields are separate copies of AutoPickup, AutoDelivery, PhysicalStatusID and
	''' FreightTypeID, so code that sets them can compare later values against them.
	''' </summary>
	Public _OrigAutoPickup As Integer
       Public _OrigAutoDelivery As Integer
       Public _OrigPhysicalStatusID As Long
       Public _OrigFreightTypeID As Long

	Public _CNRegisterID As Long = 0
       Public _ChargeZoneCode As String = ""
       Public _TransportModeCode As String = ""
       Public _FromDeliveryZoneID As Long = 0
       Public _FromDeliveryZoneCode As String = ""
       Public _FromDeliveryZoneDesc As String = ""
       Public _ToDeliveryZoneID As Long = 0
       Public _ToDeliveryZoneCode As String = ""
       Public _ToDeliveryZoneDesc As String = ""
       Public _FromDepotCode As String = ""
       Public _FromDepotDesc As String = ""
       Public _ToDepotCode As String = ""
       Public _ToDepotDesc As String = ""
       Public _TransportMode_IgnoreLinesForPricing As Boolean = False
       Public _TransportMode_ExtraChargeID As Long = 0
       Public _ChargeTypePricingCodeID As Long = 0
       Public _ContainerID As Long = 0
	Public _SealNo As String = ""
	'flags used in saving from form
	Public _DefaultReference As Boolean
       ''' <summary>
       ''' These flags are grouped here as options read during saving; setting them does nothing by
       ''' itself in this class.
       ''' </summary>
       Public _SaveConsignmentPallet As Boolean
       Public _UseSenderReceiverDepot As Boolean

       Public _ReceiverFreightTypeID As Long
       Public _UseSuppliedConsignmentNo As Boolean

	''' <summary>
	''' Saving and construction state flags; _IsFromSaving and _ConstructingConsolidatedConsignment
	''' start False.
	''' </summary>
	Public _IsFromSaving As Boolean = False
	Public _IsSplit As Boolean
	Public _ConstructingConsolidatedConsignment As Boolean = False

	Public _SubcontractorZoneID As Long
	Public _CostCalculationMethodPID As Long

	''' <summary>
	''' These are created for each instance but, like the other object fields, are shared by
	''' reference with any clone.
	''' </summary>
	Public _Receiver As New cls_SenderReceiver
	Public _SubContractor As New cls_TMS_Subcontractor

       'TMS:1004 add charge account id for pricing
       Public _ChargeAccountID As Long

       'added for create directly onto manifest
       Public _DirectManifestID As Long
       ''' <summary>
       ''' These fields carry the options for placing the consignment on a manifest when it is
       ''' created.
       ''' </summary>
       Public _CreateNewManifest As Boolean
       ''' <summary>
       ''' This starts at -1, while the other manifest IDs here start at 0, so code that reads it
       ''' cannot treat 0 as the unset value.
       ''' </summary>
       Public _ManifestIDToAddConsignTo As Long = -1
       Public _NewManifestNumber As String = ""
       Public _ManifestVehicleTypeID As Long
       Public _ManifestDriverID As Long
       Public _ManifestSubcontractorID As Long
       Public _ManifestFleetID As Long

#End Region

   End Class
