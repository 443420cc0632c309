' Holds one put-away header and its child collections as plain public fields. Lines and BatchBins
' start as empty lists, so code such as SavePutAwayLines can loop over them without a null check;
' that method also copies this ID into each line's PutAwayID.
Imports DBConnector

Public Class cls_WMS_PutAway

    Public ID As Long
    Public PutAwayNo As String = ""
    Public PutAwayDate As DateTime
    Public StatusID As Long
    Public WarehouseID As Long
    Public BinLocationID As Long
    Public PrincipalID As Long
    Public ProductID As Long
    Public ProductGroupID As Long
    Public MfgJobID As Long
    Public BatchCardID As Long
    Public StockOrderID As Long
    Public PurchaseOrderID As Long
    Public SystemType As WMS_CommonFunction.e_SystemType
    Public Instructions As String = ""
    Public LastUpdated As DateTime
    Public LastUserID As Long
    Public DateEntered As DateTime
    Public EnteredByID As Long
    Public PrintedFlag As YesNoType = YesNoType.No

    Public Lines As New List(Of cls_WMS_PutAwayLine)
    Public BatchBins As New List(Of cls_WMS_PutAwayBatchBin)

End Class
