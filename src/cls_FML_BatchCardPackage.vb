' Links a batch card to one package and one package number by their IDs.
Imports DBConnector.DBConnector

Public Class cls_FML_BatchCardPackage
    Public ID As Long
    Public BatchCardID As Long
    Public PackageID As Long
    Public PackageNumberID As Long
End Class
