' Holds one accident file record and its expense lines as plain public fields with no behaviour.
' An accident keeps its lines in the AccidentLines array, and each line also carries its own
' AccidentID value.
Imports DBConnector
Imports ICS_Enums.ICSEnums

Public Class cls_TMS_Accident
    Public ID As Long
    Public AccidentNumber As String = ""
    Public PolicyTypeID As Long
    Public PolicyNumber As String = ""
    Public Reference As String = ""
    Public FleetID As Long
    Public FleetRegistration As String = ""
    Public DriverID As Long
    Public DriverName As String = ""
    Public DriverAtFault As YesNoType = YesNoType.No
    Public AccDate As Date
    Public AccLocation As String = ""
    Public AccShDesc As String = ""
    Public FileOpenDate As Date
    Public FileClosedDate As Date
    Public StatusID As Long
    Public OtherDriverName As String = ""
    Public OtherVehicleRegistration As String = ""
    Public OtherReferenceNo As String = ""
    Public Comments As String = ""
    Public OurClaimCost As Double
    Public ThirdPartyCost As Double
    Public LastUpdated As Date
    ''' <summary>
    ''' Unlike the other text fields, ThirdPartyClaimNo has no initializer, so it starts as Nothing.
    ''' </summary>
    Public ThirdPartyClaimNo As String
    Public _AutoNumber As Boolean
    ''' <summary>
    ''' The array is Nothing until assigned, so code that walks it must check for that first.
    ''' </summary>
    Public AccidentLines() As cls_TMS_AccidentLine
End Class

Public Class cls_TMS_AccidentLine
    Public ID As Long
    Public AccidentID As Long
    Public AccFileLineNo As String = ""
    Public ExpenseDate As Date
    Public Cost As Double
    Public RecoupedCost As Double
    Public Description As String = ""
    Public Comment As String = ""
End Class
