''' <summary>
''' A route (RouteHeader row) with its lines keyed by their Sequence.
''' </summary>
Public Class cls_RouteHeader
    Public ID As Long
    Public RouteLines As New Dictionary(Of Integer, cls_RouteLines)
End Class
