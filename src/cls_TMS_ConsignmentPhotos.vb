''' <summary>
''' Photo record for a consignment event with PDAUID, file name, coordinates and last-update user
''' and time; Clone returns a memberwise copy cast back to this type.
''' </summary>
Public Class cls_TMS_ConsignmentPhotos
    Implements ICloneable
    Public ID As Long
    Public PDAUID As String
    Public ConsignmentID As Long
    Public EventTypeID As Int32
    Public FileName As String
    Public Latitude As Double
    Public Longitude As Double
    Public LastUpdated As Date
    Public LastUserID As Long

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return DirectCast(Me.MemberwiseClone(), cls_TMS_ConsignmentPhotos)
    End Function
End Class
