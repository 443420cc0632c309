''' <summary>
''' The manifest search value that asks for local manifests (starting and ending at one depot).
''' </summary>
Public Enum e_ManifestLocal
    LocalFlag = 1
End Enum
