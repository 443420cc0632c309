' Holds one depot record as public fields, defaulting to empty strings, an active non-virtual
' flag, a new address object and empty telephone and email arrays.
Option Explicit On

Public Class cls_TMS_Depot
    Public ID As Long
    Public Code As String = ""
    Public Name As String = ""
    Public ContactPerson As String = ""
    Public AddressID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public BranchID As Long
    Public _BranchCode As String = ""
    Public _BranchName As String = ""
    Public Notes As String = ""
    Public LastUpdated As Date
    Public UserDef1 As String = ""
    Public UserDef2 As String = ""
    Public UserDef3 As String = ""
    Public UserDef4 As String = ""
    Public RMWarehouseID As Long
    Public TimeZoneID As Long
    Public VirtualDepot As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Address As New DBStructure.cls_Address
    ''' <summary>
    ''' Starts as an empty array, not Nothing, so its length can be read before entries are added;
    ''' Email below does the same.
    ''' </summary>
    Public Telephone() As DBStructure.cls_Telephone = {}
    Public Email() As cls_Email = {}
End Class
