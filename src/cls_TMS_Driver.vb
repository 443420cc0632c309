' Holds a driver's employment, licence, medical, accreditation and GPS details. Its Address object
' and its document and fleet group lists are created with the driver, so none of them starts as
' Nothing. ID starts at -1 rather than 0. Underscore fields keep separate copies of the GPS IDs
' and names beside the live ones.
Imports System.Data.SqlClient
Imports ICS_Enums
Imports System.Web
Imports DBConnector

Public Class cls_TMS_Driver
    ''' <summary>
    ''' Starts at -1, unlike the Long IDs in the other classes, which start at 0.
    ''' </summary>
    Public ID As Long = -1
    Public EmployeeNo As String = ""
    Public Name As String = ""
    Public DepotID As Long
    Public LicenseTypeID As Long
    Public CategoryID As Long
    Public Position As String = ""
    Public Comments As String = ""
    Public EmployeeNotes As String = ""
    Public LastUpdated As DateTime
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public EmployeeGroupID As Long
    Public StartDate As DateTime
    Public EndDate As DateTime
    Public Salary As Double
    Public Allowance As Double
    Public ContractID As Long
    Public AddressID As Long
    Public TelephoneNo As String = ""
    Public AltPhoneNo As String = ""
    Public EmailAddress As String = ""
    Public LicenseStateID As Long
    Public LicenseExpiryDate As DateTime
    Public DOB As DateTime
    Public StatusID As Long
    ''' <summary>
    ''' These YesNoType flags have no initializer, unlike Active, so they start at the enum's zero
    ''' value.
    ''' </summary>
    Public MedicalOKFlag As DBConnector.YesNoType
    Public LastMedicalDate As DateTime
    Public NextMedicalDue As DateTime
    Public IndustryBFMAccr As DBConnector.YesNoType
    Public AccreditationNo As String = ""
    Public DateIndustryAccred As DateTime
    Public CompanyBFMAccr As DBConnector.YesNoType
    Public DateCompanyAccred As DateTime
    Public MedicalNotes As String = ""
    Public MedCheckIntervalID As Long
    Public LicenseCheckDate As DateTime
    Public AccreditationCourseID As Long
    Public LicenceNo As String = ""
    Public GPSDriverID As String = ""
    Public GPSPinCode As String = ""
    Public GPSLastUpdated As DateTime
    Public FirstName As String = ""
    Public Surname As String = ""
    Public SubcontractorID As Long
    Public HourlyRate As Decimal
    Public LoginQuSetID As Long
    Public LogoffQuSetID As Long

    Public Address As New cls_Address
    Public DriverDocuments As List(Of cls_TMS_DriverDocument) = New List(Of cls_TMS_DriverDocument)()
    Public DriverFleetGroups As List(Of cls_TMS_GPSDriver) = New List(Of cls_TMS_GPSDriver)()


    ''' <summary>
    ''' These _Orig copies are never set here; _GPSDetailsChanged starts False and stays False until
    ''' some caller changes it.
    ''' </summary>
    Public _OrigGPSDriverID As String = ""
    Public _OrigGPSPinCode As String = ""
    Public _GPSDetailsChanged As Boolean
    Public _OrigName As String = ""
    Public _OrigSurname As String = ""
    Public _OrigFirstName As String = ""
    ''' <summary>
    ''' Defaults to No when the driver is created.
    ''' </summary>
    Public _AttractsTax As YesNoType = YesNoType.No

End Class
