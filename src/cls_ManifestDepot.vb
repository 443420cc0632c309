''' <summary>
''' Plain holder for a from-depot ID and a to-depot ID.
''' </summary>
Public Class cls_ManifestDepot

    Public FromDepotID As Long
    Public ToDepotID As Long

End Class
