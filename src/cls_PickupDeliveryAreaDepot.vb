' Holds one area-to-depot link row, plus the depot code and name used only for display.
Imports DBConnector

Public Class cls_PickupDeliveryAreaDepot

    Public ID As Long
    Public PickupDeliveryAreaID As Long
    Public DepotID As Long
    Public IsDefault As YesNoType = CType(0, YesNoType)
    Public _DepotCode As String = ""
    Public _DepotName As String = ""

End Class
