' Holds one zone line row, the four columns read and written by clsTMS_SubcontractorZoneLine.
Option Strict Off
Option Explicit On
Imports DBConnector

Public Class cls_TMS_SubcontractorZoneLine

    Public ID As Long
    Public SubcontractorZoneID As Long
    Public PostCodeID As Long
    Public DepotCode As String = ""
End Class
