Imports DBConnector
Imports ICS_Security.cls_ICSSecurity
Imports ManageParameters
Imports CommonLibrary.IFMessage
Imports ICS_Enums.ICSEnums

Public Class cls_TMS_FuelTransaction								'This objects provides the structure and information about the FuelTransaction table.
    Public ID As Long												'ID as integer
    Public TransNumber As String = ""												'TransNumber varchar(10)
    Public TypeID As Long											'TypeID as integer
    Public TransDate As Date										'TransDate smalldatetime
    Public RefNumber As String = ""													'RefNumber varchar(20)
    Public PaymentTypeID As Long									'PaymentTypeID as integer
    Public AccountCardID As Long									'AccountCardID as integer
    Public LocationID As Long										'LocationID as integer
    Public LocationDesc As String = ""														'LocationDesc varchar(30)
    Public DepotID As Long											'DepotID as integer
    Public DriverID As Long											'DriverID as integer
    Public FleetID As Long											'FleetID as FullID Ref cls_Fleet
    ''' <summary>
    ''' Defaults to Local, so a transaction that never sets the job type carries Local alongside its
    ''' ManifestID.
    ''' </summary>
    Public ManifestJobType As e_ManifestJobType = e_ManifestJobType.Local   'e_tas_ManifestJobType
    Public ManifestID As Long										'ManifestID as FullID Ref cls_Manifest
    ''' <summary>
    ''' Indicated and actual kilometres are kept apart, as on cls_Fleet, and _OdoReadingTypeID holds
    ''' which kind of reading was taken. Both are Integer, so a reading above 2,147,483,647
    ''' overflows.
    ''' </summary>
    Public IndicatedOdomKms As Integer						'IndicatedOdomKms as FullID Ref cls_TMS_Odometer
    Public ActualOdomKms As Integer							'ActualOdomKms as FullID Ref cls_TMS_Odometer
    Public DistanceTravelled As Integer						'DistanceTravelled as integer
    Public FuelTypeID As Long										'FuelTypeID as integer
    ''' <summary>
    ''' Litres and the price, discount, rebate, fee and total fields are Double. Most cent amounts
    ''' are not exact in binary floating point, so round before comparing totals.
    ''' </summary>
    Public Litres As Double											'Litres as FullID Ref cls_TMS_Fuel_Litres
    Public Price As Double											'Price as FullID Ref cls_TMS_Fuel_Price
    Public Discount As Double										'Discount as FullID
    Public Rebate As Double                                         'Rebate as FullID
    Public TransFee As Double										'TransFee as FullID Ref cls_TMS_Fuel_TransFees
    Public TotalPrice As Double										'TotalPrice as FullID
    Public Comment As String = ""														'Comment varchar(max)
    Public Validated As Integer								'Validated int
    Public LastUpdated As Date										'LastUpdated datetime
    Public StatusID As Long											'StatusID as integer
    ''' <summary>
    ''' Fields with a leading underscore hold codes, descriptions and numeric values from related
    ''' lookup tables, per their comments, beside the table's own columns.
    ''' </summary>
    Public _TypeCode As String = ""																'from TransactionType
    Public _TypeDescription As String = ""														'from TransactionType
    Public _TypeNumericValue As Double
    Public _PaymentTypeCode As String = ""
    Public _PaymentTypeDescription As String = ""

    Public _LocationCode As String = ""
    Public _LocationDescription As String = ""

    Public _DepotCode As String = ""																'From Depot
    Public _DepotDescription As String = ""														'From Depot
    Public _DriverCode As String = ""
    Public _DriverDescription As String = ""

    Public _FleetCode As String = ""
    Public _FleetDescription As String = ""

    Public _FuelTypeCode As String = ""
    Public _FuelTypeDescription As String = ""

    Public _StatusCode As String = ""																'from FuelTransStatus
    Public _StatusDescription As String = ""													'from FuelTranstatus
    Public _StatusNumeric As Double
    Public _OdoReadingTypeID As Long								'Used to hold actual / indicated value of reading type.
    Public _CancelledStatusID As Long                                    'Used to hold the ID of the cancelled status
End Class
