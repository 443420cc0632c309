''' <summary>
''' Plain data classes for a scan-file header and its lines, where GetSQL_InsertLines copies the
''' header's ID into each line's CNBarcodeScanFileID. The header's line list starts as Nothing,
''' string fields start as "", and YesNoType fields start as No.
''' </summary>
Public Class cls_TMS_CNBarcodeScanFile
 Public ID As Long
 Public LocationRefTypeID As Long
 Public LocationRefID As Long
 Public Filename As String = ""
 Public DateCreated As Date
 Public ScanFile As SystemPublicInterface.cls_FileStructure
 Public CNBarcodeScanFileLines As List(Of cls_TMS_CNBarcodeScanFileLines)
 Public _SingleScan As DBConnector.YesNoType = DBConnector.YesNoType.No
End Class

Public Class cls_TMS_CNBarcodeScanFileLines
 Public ID As Long
 Public CNBarcodeScanFileID As Long
 Public TrackingID As Long
 Public CNItemDetailID As Long
 Public Barcode As String = ""
 Public Scanned As DBConnector.YesNoType = DBConnector.YesNoType.No

End Class
