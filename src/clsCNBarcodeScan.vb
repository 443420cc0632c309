' Holds only an enum of three codes, 0 to 2, for the outcome of matching a barcode scan.
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports DBConnector.YesNoType
Imports DevExpress.XtraExport
Imports SystemPublicInterface.cls_FileStructure

Public Class clsCNBarcodeScan

 Public Enum eMatchingType
  NoBarcode = 0
  Matched = 1
  NoConsignment = 2
 End Enum

End Class
