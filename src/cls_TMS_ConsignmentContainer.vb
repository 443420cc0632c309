''' <summary>
''' Links a container to a consignment and item line with pickup, return and drop-off parties, a
''' dehire due date and three direct flags defaulting to No; underscore fields add a deleted mark,
''' original container ID, number and type.
''' </summary>
Public Class cls_TMS_ConsignmentContainer
    Public ID As Long
    Public ConsignmentID As Long
    Public CNItemLineID As Long
    Public ContainerID As Long
    Public PickupOffsiteTypeID As Long
    Public ReturnOffsiteTypeID As Long
    Public DehireDueDate As Date
    Public DirectDeliveryFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public PickupSenderID As Long
    Public PickupDirectFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public DropOffReceiverID As Long
    Public DropOffDirectFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public _Deleted As Boolean
    Public _OrigContainerID As Long
    Public _ContainerNo As String = ""
    Public _ContainerTypeID As Long

End Class
