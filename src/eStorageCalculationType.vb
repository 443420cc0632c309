''' <summary>
''' How a storage charge is worked out.
''' </summary>
Public Enum eStorageCalculationType
    cstStorageChargeBasedOnRecordedSOH = 1
End Enum
