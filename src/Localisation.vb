''' <summary>
''' Codes of the transport route set-up.
''' </summary>
Public Class Localisation
    ''' <summary>RouteLines.RefType: 1 is a depot, 2 a pickup/delivery area, 3 a line of its own.</summary>
    Public Enum RouteLineRefType
        DEPOT = 1
    End Enum
End Class
