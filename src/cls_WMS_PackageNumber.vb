''' <summary>
''' Plain record for one package number row, with database columns plus underscore-prefixed package
''' type fields. Its strings start empty rather than Nothing.
''' </summary>
Public Class cls_WMS_PackageNumber
    ' Database columns
    Public ID As Long
    Public PackageNumber As String = ""
    Public BarCode As String = ""
    Public PackageTypeID As Long
    Public StatusID As Long
    Public CreatedBy As Long
    Public CreatedDate As Date
    Public PackageID As Long
    Public PrefixID As Long
    Public ReservedUserID As Long
    Public _PackageTypeCode As String = ""
    Public _PackageTypeDesc As String = ""
    Public _UOMID As Long
End Class
