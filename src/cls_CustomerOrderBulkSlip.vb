' Holds one customer order bulk slip header: slip number, status, dates, assigned user, warehouse,
' principal, receiver and manifest links, a manifest counter, and yes/no flags for printing, print
' order and verified labels, each starting at 0.
Imports DBConnector
Public Class cls_CustomerOrderBulkSlip
    Public ID As Int64
    Public SlipNumber As String = ""
    Public OrderDate As Date
    Public StatusID As Int64
    Public DateRequired As Date
    Public DateCreated As Date
    Public LastUpdated As Date
    Public LastUserID As Int64
    Public AssignedToID As Int64
    Public WarehouseID As Int64
    Public PrincipalID As Int64
    Public ReceiverID As Int64
    Public ManifestID As Int64
    Public PrintNeededFlag As YesNoType = 0
    Public ManifestCounter As Integer

    Public LabelsVerifiedFlag As YesNoType = 0
    Public PrintAscendingFlag As YesNoType = 0

    Public _AllowPartialPicks As Boolean
End Class
