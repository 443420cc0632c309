' Holds one tyre repair record as public fields, mostly ids, dates, costs and kilometre counts.
' RepairType and StatusID are each held twice, as the current value and as an _Orig_ copy stored
' beside it.
Imports ICS_Enums.Enums

Public Class cls_TMS_TyreRepairs
    Public ID As Long
    Public RepairNo As String = ""
    Public RepairType As eTyreRepairType
    Public TyreID As Long
    Public DepotID As Long
    Public RepairDate As Date
    Public EnteredDate As Date
    Public LastUpdatedDate As Date
    Public EnteredBy As Long
    Public LastUpdatedBy As Long
    Public Repairer As String = ""
    Public EmployeeID As Long
    Public CreditorID As Long
    Public InvoiceID As Long
    Public Description As String = ""
    Public RepairCost As Double
    Public OtherCost As Double
    Public CaseKms As Double
    Public RetreadKms As Double
    Public RetreadCount As Integer
    Public StatusID As Long

    'Orig values
    Public _Orig_RepairType As eTyreRepairType
    Public _Orig_StatusID As Long
End Class
