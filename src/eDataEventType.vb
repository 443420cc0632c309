''' <summary>
''' Data event kinds numbered implicitly from Logon at 1 to EndRest at 4.
''' </summary>
Public Enum eDataEventType
    Logon = 1
    Logoff
    StartRest
    EndRest
End Enum
