' Maps a suburb and postcode to an area through PickupDeliveryAreaID, with creation and update
' audit fields, a customer list created empty, and underscore fields for the area's code and
' description.
Imports DBConnector


Public Class cls_PostCodeToDeliveryArea

    Public ID As Long
    Public Suburb As String = ""
    Public PostCode As String = ""
    Public PickupDeliveryAreaID As Long
    Public Active As YesNoType = YesNoType.Yes
    Public DateCreated As DateTime
    Public CreatedByID As Long
    Public DateUpdated As DateTime
    Public UpdatedByID As Long

    Public lstPostCodeToDeliveryAreaCustomer As List(Of cls_PostCodeToDeliveryAreaCustomer) = New List(Of cls_PostCodeToDeliveryAreaCustomer)()
    Public _AreaCode As String = ""
    Public _AreaDescription As String = ""
    Public _IsDebtorOverride As Boolean

End Class
