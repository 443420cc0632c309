''' <summary>
''' Events written to the ServerQueue for the server's cache.
''' </summary>
Public Class clsServerCacheEvents
    ''' <summary>ServerQueue.ActionEnum: what the server does with the row.</summary>
    Public Enum enumServerActionToTake
        DoNothing = 0
    End Enum
End Class
