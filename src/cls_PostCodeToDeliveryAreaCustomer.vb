''' <summary>
''' Holds one customer-to-area link row. Keys default to 0, which the save code treats as new or
''' unset, and the underscore fields hold joined display text.
''' </summary>
Public Class cls_PostCodeToDeliveryAreaCustomer

    Public ID As Long = 0
    Public PostCodeToDeliveryAreaID As Long = 0
    Public CustomerID As Long = 0
    Public PickupDeliveryAreaID As Long = 0
    Public DateCreated As Date
    Public CreatedByID As Long = 0
    Public DateUpdated As Date
    Public UpdatedByID As Long = 0

    Public _CustomerCode As String = ""
    Public _CustomerName As String = ""
    Public _AreaCode As String = ""
    Public _AreaDescription As String = ""
End Class
