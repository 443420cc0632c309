''' <summary>
''' Plain fields mirroring one TMS_POP_CNItemLine row; _FreightTypeID comes from the joined
''' consignment, not this table.
''' </summary>
Public Class cls_TMS_POP_CNItemLine
    Public ID As Long
    Public CNItemLineID As Long
    Public ReasonID As Long
    Public ReasonNote As String = ""
    Public POPID As Long
    Public ManifestLineID As Long
    Public ProcessedDatetime As DateTime

    Public _FreightTypeID As Long
End Class
