''' <summary>
''' Register state is Created at 0 (the default) or Cancelled at 1.
''' </summary>
Public Enum eWELNEVIKRegisterStatus
    Created = 0
    Cancelled = 1
End Enum
