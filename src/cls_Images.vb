''' <summary>
''' Plain record for a stored image: its bytes, dimensions, size, file name, active flag and audit
''' fields, with no sync attributes and no base class.
''' </summary>
Public Class cls_Images

    Public ID As Long
    Public Name As String = ""
    Public ImageContent As Byte() = Nothing
    Public Width As Double
    Public Height As Double
    Public Size As Double
    Public Filename As String = ""
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public ReleaseTypeID As Long
    Public LastUpdated As Date
    Public LastUserID As Long
    Public EnteredByID As Long
    Public DateEntered As Date
    Public _ImageContent_VarName As String = "?"

End Class
