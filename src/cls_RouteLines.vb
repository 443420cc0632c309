''' <summary>
''' One row of RouteLines: a stop on a route. RefType says what ReferenceID points at (1 a
''' TMS_Depot, 2 a PickupDeliveryArea, 3 a free-text stop named by Description).
''' </summary>
Public Class cls_RouteLines
    ''' <summary>The column names of RouteLines, used to read rows by name.</summary>
    Public Enum enm_RouteLines
        ID
        RouteHeaderID
        ReferenceID
        RefType
        Distance
        Sequence
        Description
    End Enum

    Public ID As Long
    Public RouteHeaderID As Long
    Public ReferenceID As Long
    Public RefType As Integer
    Public Distance As Decimal
    Public Sequence As Integer
    Public Description As String = ""
End Class
