''' <summary>
''' Documentation kinds run implicitly from 1 to 6, with Other fixed at 9.
''' </summary>
Public Enum eDocumentationType
    UserManual = 1
    HowTo
    Menu
    Form
    Parameter
    ClientPref
    Other = 9
End Enum
