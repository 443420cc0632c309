''' <summary>
''' Depreciation entry types: Manual is 1, Calculate 2 and Both 3.
''' </summary>
Public Enum eDepreciationType
    Manual = 1
    Calculate = 2
    Both = 3
End Enum
