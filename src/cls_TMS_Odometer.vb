' Declares two data holders: an odometer fitted to a fleet unit, with install and retire readings
' and an Offset, and a dated reading for a fleet unit that holds both indicated and actual
' kilometres.
Imports DBConnector
Imports ICS_Enums.ICSEnums

Public Class cls_TMS_Odometer
    Public ID As Long
    Public FleetID As Long
    Public InstallDate As Date
    Public InstallOdomKms As Integer
    Public Offset As Integer
    Public RetiredDate As Date
    Public RetireOdomKms As Integer
    Public _NewOdomKms As Integer
End Class

Public Class cls_TMS_OdometerReading
    Public ID As Long
    Public FleetID As Long
    Public ReadDate As Date
    Public IndicatedOdomKms As Integer
    Public ActualOdomKms As Integer
    Public TypeID As Long
    Public DateEntered As Date
    Public Confirmed As YesNoType = YesNoType.No
    Public ReferenceID As Long
    Public _ReferenceIDSQL As String = ""
End Class
