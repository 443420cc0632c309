' Row class for the UnmatchedBarcodes table, built on the sync library's base class with IsSync
' and every field's Sync set to False.
Imports icsSync.cls_Sync.Table
Imports icsSync.cls_Sync.Field
Imports icsSync.cls_Sync

<Table("UnmatchedBarcodes", IsSync:=False, SyncType:="icsSync.cls_Sync")>
Public Class cls_UnmatchedBarcodes
    Inherits icsSync.cls_Sync

    <Field(Sync:=False)>
    Public ID As Long
    <Field(Sync:=False)>
    Public Barcode As String = ""
    <Field(Sync:=False)>
    Public BarcodeScanLogID As Long
    <Field(Sync:=False)>
    Public ScanWhen As Date
End Class
