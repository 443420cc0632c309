' Holds a consignment template: a consignment plus a code, a description, a Yes/No pickup flag per
' weekday, and an auto-create flag, date range and day count.
Imports DBConnector

Public Class cls_TMS_ConsignmentTemplate
    Inherits cls_TMS_Consignment

    Public Code As String = ""
    Public Description As String = ""

    Public Pickup_Monday As YesNoType = YesNoType.No
    Public Pickup_Tuesday As YesNoType = YesNoType.No
    Public Pickup_Wednesday As YesNoType = YesNoType.No
    Public Pickup_Thursday As YesNoType = YesNoType.No
    Public Pickup_Friday As YesNoType = YesNoType.No
    Public Pickup_Saturday As YesNoType = YesNoType.No
    Public Pickup_Sunday As YesNoType = YesNoType.No

    Public AutoCreate As YesNoType = YesNoType.No
    Public AutoCreate_StartDate As Date
    Public AutoCreate_EndDate As Date
    Public AutoCreate_DaysPriorToPickup As Integer = 0

    ''' <summary>
    ''' Empty arrays rather than Nothing make the save builders treat a template's lines as present,
    ''' so saving a stored template with no lines deletes its stored lines.
    ''' </summary>
    Public Sub New()
        ConsignmentLines = New cls_TMS_ConsignmentLine() {}
        ExtraChargeLines = New cls_TMS_ConsignmentExtraCharges() {}
    End Sub

End Class
