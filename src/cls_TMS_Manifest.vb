Imports DBConnector
Imports System.Collections.Generic
Imports ICS_Enums.ICSEnums

''' <summary>
''' One manifest, covering its depots, times, odometer, vehicle, driver, subcontractor and carrier
''' costs, plus the child lists below. Underscore fields carry looked-up or working values.
''' </summary>
Public Class cls_TMS_Manifest
    Public ID As Long ''' ID as integer [primary key]
    ''' <summary>
    ''' ManifestNumber fits varchar(8), so a longer number does not fit the column.
    ''' </summary>
    Public ManifestNumber As String = ""                                         ''' ManifestNumber varchar(8) [index 1]
    Public DateEntered As Date                                         ''' DateEntered smalldatetime
    Public DepartmentCodeID As Long                                    ''' DepartmentID as int
    Public FromDepotID As Long                                         ''' FromDepotID as int
    Public ToDepotID As Long           ''' ToDepotID as int
    Public StatusID As Long                                         ''' StatusID as integer
    Public EstStartDateTime As Date                                         ''' EstStartDateTime smalldatetime
    Public EstFinishDateTime As Date                                         ''' EstFinishDateTime smalldatetime
    Public ActStartDateTime As Date                                         ''' ActStartDateTime smalldatetime
    Public ActFinishDateTime As Date                                         ''' ActFinishDateTime smalldatetime
    ''' <summary>
    ''' Odometers are Integer here but Long on cls_Fleet, so a Long reading above 2,147,483,647
    ''' overflows when copied in.
    ''' </summary>
    Public StartOdometer As Integer                                         ''' StartOdometer int
    Public FinishOdometer As Integer                                         ''' FinishOdometer int
    Public RouteCodeID As Long                                         ''' RouteCodeID as integer
    Public VehicleTypeID As Long                                         ''' VehicleTypeID as int
    Public LoadTypeID As Long                                         ''' LoadTypeID as int
    Public LoadedBy As String = ""                                       ''' LoadedBy varchar(30)
    Public SealNumber As String = ""                                       ''' SealNumber varchar(30)
    Public DriverID As Long                                         ''' DriverID as integer
    Public DebtorID As Long                                         ''' DebtorID as integer
    Public FleetID As Long                                         ''' FleetID as FullID Ref cls_Fleet
    Public TruckID As Long                                         ''' TruckID as FullID
    Public SubcontractorID As Long                                         ''' SubcontractorID as FullID
    Public SubcontractorRegNo As String = ""                                       ''' SubcontractorRegNo varchar(20)
    Public SubcontractorInvoiceRef As String = ""                                ''' SubcontractorInvoiceRef varchar(50)
    Public SubcontractorCost As Double                                         ''' SubcontractorCost Money
    Public CarrierID As Long                                         ''' CarrierID as integer
    Public Vessel As String = ""                                       ''' Vessel varchar(30)
    Public CarrierInvoiceRef As String = ""                                ''' CarrierInvoiceRef varchar(50)
    Public CarrierCost As Double                                         ''' CarrierCost Money
    Public [Note] As String = ""                                               ''' Note varchar(2000)
    Public ManifestKilometres As Double                                         ''' ManifestKilometres decimal(18,2)
    Public ManifestHours As Double                                         ''' ManifestHours decimal(18,2)
    ''' <summary>
    ''' smalldatetime keeps whole minutes, so 10:15:29 is stored as 10:15 and 10:15:30 as 10:16.
    ''' </summary>
    Public LastUpdated As Date                                         ''' LastUpdated smalldatetime
    ''' <summary>
    ''' Typed as Integer rather than e_TMS_JourneyLocations, so any integer is accepted.
    ''' </summary>
    Public FromLocationType As Integer                                         ''' FromLocationType as integer [e_TMS_JourneyLocations]
    Public ToLocationType As Integer                                         ''' ToLocationType as integer [e_TMS_JourneyLocations]
    ''' <summary>
    ''' clsManifestInvoicingFunction.GetSQL_UpdateManifestFinancialStatus builds the update that
    ''' sets this column.
    ''' </summary>
    Public FinancialStatusID As long                                         ''' FinancialStatusID as integer
    Public OverrideCarrierCost As YesNoType = YesNoType.No        ''' OverrideCarrierCost as char(1)
    Public OverrideSubCost As YesNoType = YesNoType.No        ''' OverrideSubCost as char(1)
    Public TotalCosts As Double                                         ''' TotalCosts as FullID Ref cls_TMS_Costs
    Public CarrierInvoiceID As Long                                         ''' CarrierInvoiceID as integer
    Public IsParent As YesNoType = YesNoType.No        ''' IsParent as char(1)
    Public ParentID As Long                                         ''' ParentID as integer
    Public DeliveryRunID As Long                                         ''' DeliveryRunID as integer
    Public BulkSlipPrintNeededFlag As YesNoType = YesNoType.No ''' BulkSlipPrintNeededFlag as char(1)
    Public ChargedHours As Double                                         ''' ChargedHours as FullID Ref cls_TMS_ChargedHours
    Public EnteredByID As Long             ''' EnteredByID as int
    Public UpdatedByID As Long                                         ''' UpdatedByID as int
    Public IsDriverToldStartTime As YesNoType = YesNoType.No  ''' IsDriverToldStartTime char(1)
    Public PrintedFlag As YesNoType = YesNoType.No  ''' PrintedFlag CHAR
    Public PrintCount As Integer     ''' PrintCount int
    Public LabelsVerifiedFlag As YesNoType = YesNoType.No ''' LabelsVerifiedFlag char(1)
    Public SentToCarrierFlag As YesNoType = YesNoType.No ''' SentToCarrierFlag char(1)
    ''' <summary>
    ''' ExternalReference has no default, so it is Nothing until set.
    ''' </summary>
    Public ExternalReference As String   ''' ExternalReference varchar(255)
    Public TotalRevenue As Decimal   ''' TotalRevenue decimal(18,2)
    Public TotalRevenueUpdated As Date   ''' TotalRevenueUpdated datetime
    Public DateCreated As Date       ''' DateCreated smalldatetime
    Public ExportedToFleetManager As YesNoType = YesNoType.No ''' ExportedToFleetManager char(1)

    Public _FromDepotCode As String = ""                               'from location
    Public _FromDepotDescription As String = ""                        'from location
    Public _ToDepotCode As String = ""                        'from location
    Public _ToDepotDescription As String = ""                        'from location

    Public _StatusCode As String = ""                               'from base  table.
    Public _StatusDescription As String = ""                        'from base table
    Public _StatusNumeric As Double
    Public _PrevStatusID As Long
    Public _PrevStatusNumeric As Double
    Public _VehicleTypeCode As String = ""                        'from cls_TMS_VehicleType
    Public _VehicleTypeDescription As String = ""                        'from cls_TMS_VehicleType
    Public _LoadTypeCode As String = ""                        'from cls_tms_loadtype
    Public _LoadTypeDescription As String = ""                        'from cls_tms_loadtype
    Public _LoadType_SpecifyQtyRequired As Boolean                    'see DBNotes "Manifest.LoadTypeID.._LoadType_SpecifyQtyRequired Column"
    Public _DriverNo As String = ""                        'from cls_TMS_Driver
    Public _DriverName As String = ""                        'driver name
    Public _LinkedFleetCode As String = ""                        'from cls_tms_fleetlink code
    Public _LinkedFleetDescription As String = ""                        'from cls_tms_fleetlink description
    Public _LinkedFleetFleetNumbers As String = ""                        'from cls_tms_fleet
    ''' <summary>
    ''' These capacities are Long, while cls_Fleet.WeightCapacity is Decimal. Converting rounds half
    ''' to even, so 12.5 becomes 12 and 13.5 becomes 14.
    ''' </summary>
    Public _LinkedFleetWeightCapacity As Long = 0                        'from cls_tms_fleet
    Public _TruckCode As String = ""                        'from cls_tms_fleet
    Public _TruckDescription As String = ""                        'from cls_tms_fleet
    Public _TruckRegistrationNo As String = ""                        'from cls_tms_fleet
    Public _TruckVehicleType As String = ""                        'from cls_tms_fleet
    Public _TruckLicenceTypeRequired As String = ""                'from cls_tms_fleet
    Public _TruckWeightCapacity As Long = 0                        'from cls_tms_fleet
    ''' <summary>
    ''' These totals are summed elsewhere and stored here. This class does not recompute them when
    ''' lines change.
    ''' </summary>
    Public _TotalWeight As Decimal                        'pre-summed
    Public _TotalCubic As Decimal   'pre-summed
    Public _PrevManifestContainers As List (Of cls_TMS_ManifestContainer) = New List (Of cls_TMS_ManifestContainer)  'A list of the previous containers.
    Public _UpdateDocumentDeliveryDates As Boolean = False                        'A Check to see whether the Manifest Container Requested dates need to be updated
    Public _ManifestConsignmentCosts As List (Of cls_TMS_ManifestConsignmentCost) = New List (Of cls_TMS_ManifestConsignmentCost)  'A list of manifest consignment costs to apply during save.

    ''' <summary>
    ''' Each list is created per instance, so a new manifest starts with empty lists rather than
    ''' Nothing.
    ''' </summary>
    Public ManifestContainers As List (Of cls_TMS_ManifestContainer) = New List (Of cls_TMS_ManifestContainer)                      'See DBNotes "Manifest Packs Object"
    Public ManifestExtraCosts As List (Of cls_TMS_ManifestExtraCost) =   New List (Of cls_TMS_ManifestExtraCost)
    Public ManifestFleet As List (Of cls_TMS_ManifestFleet) = New List (Of cls_TMS_ManifestFleet)                      'See DBNotes "REL 3.1 Manifest Planning_New Business Rules_.._ManifestFleet Function Group"
    Public ManifestDriver As List (Of cls_tms_manifestdriver) = New List (Of cls_tms_manifestdriver)
    Public ManifestTimes As New List (Of cls_TMS_ManifestTimes)
    Public DeliveryRuns As List (Of cls_TMS_ManifestDeliveryRun) = New List (Of cls_TMS_ManifestDeliveryRun)

    ''' <summary>
    ''' Returns a copy in which the four lists below are new lists holding the same element objects.
    ''' Adding or removing an element in the copy leaves the original's list alone, but editing an
    ''' element changes both. ManifestDriver, ManifestTimes, DeliveryRuns and
    ''' _ManifestConsignmentCosts are not recreated, so the copy and the original share those lists.
    ''' </summary>
    Public Function Clone() As cls_TMS_Manifest
        ' MemberwiseClone returns Object. Assigning it to cls_TMS_Manifest compiles only with
        ' Option Strict Off.
        Dim oManifest As cls_TMS_Manifest = MemberwiseClone
        oManifest.ManifestContainers = New List (Of cls_TMS_ManifestContainer)
        ' ToArray throws if the source list has been set to Nothing, so these four lists must not
        ' be Nothing when Clone is called.
        oManifest.ManifestContainers.AddRange (ManifestContainers.ToArray)
        oManifest.ManifestExtraCosts = New List(Of cls_TMS_ManifestExtraCost)
        oManifest.ManifestExtraCosts.AddRange(ManifestExtraCosts.ToArray)
        oManifest.ManifestFleet = New List (Of cls_TMS_ManifestFleet)
        oManifest.ManifestFleet.AddRange (ManifestFleet.ToArray)

        oManifest._PrevManifestContainers = New List (Of cls_TMS_ManifestContainer)
        oManifest._PrevManifestContainers.AddRange (_PrevManifestContainers.ToArray)
        Return oManifest
    End Function
End Class
