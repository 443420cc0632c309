Imports DBConnector
Imports ICS_Security.cls_ICSSecurity
Imports ManageParameters
Imports CommonLibrary.IFMessage
Imports ICS_Enums.ICSEnums

''' <summary>
''' One vehicle record. Each field mirrors the column named in its trailing comment; the fields with
''' a leading underscore, apart from _AutoNumber, are filled from FleetStatus, per their comments.
''' </summary>
Public Class cls_Fleet
    Public ID As Long                           'ID as integer [primary key]
    Public FleetNo As String = ""               'FleetNo VARCHAR(10)
    Public VehicleTypeID As Long                'VehicleTypeID as integer
    Public VehicleMakeID As Long                'VehicleMakeID as integer
    Public VehicleModelID As Long               'VehicleModelID as integer,
    Public FleetStatusID As Long                'FleetStatusID as integer,
    Public RegistrationNo As String = ""        'RegistrationNo char(50)
    Public RegisteredStateID As Long            'RegisteredStateID as integer
    ''' <summary>
    ''' A Date field that is never assigned holds Date.MinValue, which is below the lowest value
    ''' smalldatetime and datetime accept, so unset dates need handling before they reach those
    ''' columns.
    ''' </summary>
    Public InServiceDate As Date                'InServiceDate smalldatetime
    Public OutServiceDate As Date               'OutServiceDate smalldatetime
    Public YearFirstRegistered As Integer       'YearFirstRegistered int
    Public GCM As Integer                       'GCM int
    Public GVM As Integer                       'GVM int
    Public YearManufacture As Integer           'YearManufacture int
    Public Tare As Integer                      'Tare int
    Public FuelTypeID As Long                   'FuelTypeID int
    Public AccessoryEquipment As String = ""    'AccessoryEquipment char(50)
    Public PalletCapacity As Integer            'PalletCapacity int
    ''' <summary>
    ''' LastOdometerReading is a Date, so it records when the last reading was taken. The kilometres
    ''' are in OdometerIndicated and OdometerActual.
    ''' </summary>
    Public LastOdometerReading As Date          'LastOdometerReading DateTime
    ''' <summary>
    ''' The odometer fields are Long but their columns are int, so a value above 2,147,483,647 fits
    ''' here but not in the column.
    ''' </summary>
    Public OdometerIndicated As Long            'OdometerIndicated int
    Public OdometerActual As Long               'OdometerActual int
    Public OdometerReadingTypeID As Long        'OdometerReadingTypeID int
    Public AverageKM As Integer                 'AverageKM int
    Public OwningBranchID As Long               'OwningBranchID int
    Public OperatingBranchID As Long            'OperatingBranchID int
    Public FuelCapacity As Integer              'FuelCapacity int
    Public ChassisNo As String = ""             'ChassisNo char(20)
    ''' <summary>
    ''' decimal(18,2) keeps two places, so 2.456 is stored as 2.46.
    ''' </summary>
    Public BodySizeInternalLength As Decimal    'BodySizeInternalLength decimal(18,2)
    Public BodySizeInternaHeight As Decimal     'BodySizeInternalHeight decimal(18,2)
    Public BodySizeInternaWidth As Decimal      'BodySizeInternalWidth decimal(18,2)
    Public CubicCapacity As Decimal             'CubicCapacity decimal(18,2)
    Public WeightCapacity As Decimal            'WeightCapacity decimal(18,2)
    Public LitreCapacity As Decimal             'LitreCapacity decimal(18,2)
    Public EngineMakeID As Long                 'EngineMakeID int
    Public EngineNoOnBlock As String = ""       'EngineNoOnBlock char(100)
    Public EngineModelSeries As String = ""     'EngineModelSeries char(100)
    Public HorsePower As Integer                'HorsePower int
    Public OpeningIndicatedOdometer As Long     'OpeningIndicatedOdometer int
    Public OpeningActualOdometer As Long        'OpeningActualOdometer int
    Public PurchaseDate As Date                 'PurchaseDate datetime
    ''' <summary>
    ''' Money amounts are held as Double, which cannot represent most cent values exactly. The money
    ''' column keeps four decimal places.
    ''' </summary>
    Public PurchasePrice As Double              'PurchasePrice money
    Public GL_Location As Long                  'GL_Location int
    Public GL_CostCentreID As Long              'GL_CostCentreID int
    Public GL_AccountID As Long                 'GL_AccountID int
    Public RegistrationDueDate As Date          'RegistrationDueDate datetime
    Public TankLicenceNo As String = ""         'TankLicenceNo char(50)
    Public TankLicenceDueDate As Date           'TankLicenceDueDate datetime
    Public SaleDate As Date                     'SaleDate datetime
    Public SalePrice As Double                  'SalePrice money
    Public InsuranceDueDate As Date             'InsuranceDueDate datetime
    Public InsuranceCompanyID As Long           'InsuranceCompanyID int
    Public InsuranceValue As Double             'InsuranceValue money
    Public PolicyNo As String = ""              'PolicyNo char(50)
    Public OwnerTypeID As Long                  'OwnerTypeID int
    Public OwnerID As Long                      'OwnerID int
    Public OperatingDepotID As Long             'OperatingDepotID int
    Public LicenseTypeRequiredID As Long        'LicenseTypeRequiredID int
    Public LastUpdated As Date                  'LastUpdated datetime
    Public UpdatedByID As Long                  'UpdatedByID int
    Public CreatedDate As Date                  'CreatedDate datetime
    Public CreatedByID As Long                  'CreatedByID int
    Public CommodityID As Long                  'CommodityID int
    Public UserDef1ID As Long                   'UserDef1ID int
    Public UserDef2ID As Long                   'UserDef2ID int
    Public UserDef3ID As Long                   'UserDef3ID int
    ''' <summary>
    ''' AverageKMLitre goes to a money column and keeps four places there, so 3.456789 becomes
    ''' 3.4568.
    ''' </summary>
    Public AverageKMLitre As Double             'AverageKMLitre Money
    ''' <summary>
    ''' The Yes/No flags default to No and are stored as char(1).
    ''' </summary>
    Public SleeperEquiped As YesNoType = YesNoType.No 'SleeperEquiped Char(1)
    Public FleetGroupID As Long                 'FleetGroupID int
    Public FleetVehicleNo As Long
    Public SalesAreaID As Long                  'SalesAreaID int
    Public GPSUnit As String = ""               'GPSUnit VARCHAR(20)
    Public GPSSystemID As Long = 0              'GPSSystemID int
    Public NHVRAccreditationFlag As YesNoType = YesNoType.No    'NHVRAccreditationFlag char(1)
    Public LabelNo As String = ""                               'LabelNo VARCHAR(10),
    Public CertOfFitnessDate As Date                            'CertOfFitnessDate smalldatetime
    Public MaintenanceFlag As YesNoType = YesNoType.No          'MaintenanceFlag char(1)
    Public MaintenanceEntryDate As Date                         'MaintenanceEntryDate smalldatetime
    Public MaintenanceExitDate As Date                          'MaintenanceExitDate smalldatetime
    Public MassFlag As YesNoType = YesNoType.No                 'MassFlag char(1)
    Public MassEntryDate As Date                                'MassEntryDate smalldatetime
    Public MassExitDate As Date                                 'MassExitDate smalldatetime
    Public ServiceDueDate As Date                               'ServiceDueDate smalldatetime
    Public HydrostaticTestingDueDate As Date                    'HydrostaticTestingDueDate smalldatetime
    Public VentValveTestingDueDate As Date                      'VentValveTestingDueDate smalldatetime
    Public ExternalVehicleID As String = ""                     'ExternalVehicleID char (30)
    Public _FleetStatusCode As String = ""                      'From FleetStatus
    Public _FleetStatusDescription As String = ""               'From FleetStatus
    Public _FleetStatusNumeric As Double                        'From FleetStatus
    Public _AutoNumber As Boolean = False


    ''' <summary>
    ''' MemberwiseClone copies every field one for one. The numeric, Date, Boolean and String fields
    ''' here cannot be changed through the copy, because strings are immutable. A field added later
    ''' that holds an array or list would be shared by both objects.
    ''' </summary>
    Public Function Clone() As cls_Fleet
        ' MemberwiseClone returns Object. Returning it as cls_Fleet without a cast compiles only
        ' with Option Strict Off.
        Return MemberwiseClone()
    End Function


End Class
