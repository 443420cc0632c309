''' <summary>
''' Extends cls_TMS_Manifest with a code, a description, seven per-weekday pickup flags and
''' auto-create settings (a flag, a start and end date, and a days-prior-to-pickup count); every
''' flag starts as No, the count as 0, and both unset dates as Date.MinValue.
''' </summary>
Public Class cls_TMS_ManifestTemplate
    Inherits cls_TMS_Manifest

    Public Code As String = ""
    Public Description As String = ""

    Public Pickup_Monday As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Pickup_Tuesday As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Pickup_Wednesday As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Pickup_Thursday As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Pickup_Friday As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Pickup_Saturday As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public Pickup_Sunday As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public AutoCreate As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public AutoCreate_StartDate As Date
    Public AutoCreate_EndDate As Date
    Public AutoCreate_DaysPriorToPickup As Integer = 0
End Class
