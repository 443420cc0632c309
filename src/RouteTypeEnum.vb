''' <summary>
''' Route point types: Depot is 1, Area 2 and WayPoint 3.
''' </summary>
Public Enum RouteTypeEnum
    Depot = 1
    Area = 2
    WayPoint = 3
End Enum
