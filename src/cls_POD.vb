' Holds one consignment's delivery record: separate date and time fields, an in-memory image with
' its filename, and a status.
Option Explicit On
Option Strict On
Imports System.Drawing
Public Class cls_POD
	Public ConsignmentID As Long
	Public ActualDeliveryDate As DateTime
	Public ActualDeliveryTime As DateTime
    Public PODImage As Image
    Public PODID As Long
    Public PODImageFilename As String
    Public PhysicalStatusID As Long
    Public ConsignmentNo As String

End Class
