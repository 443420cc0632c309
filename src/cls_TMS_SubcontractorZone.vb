' Holds one subcontractor zone record in memory, with its postcode lines kept in Lines.
Option Strict Off
Option Explicit On
Imports DBConnector

Public Class cls_TMS_SubcontractorZone

    Public ID As Long
    Public SubcontractorID As Long
    Public SubcontractorCode As String = ""
    Public Code As String = ""
    Public Description As String = ""
    Public Active As YesNoType = YesNoType.Yes
    Public CreatedByID As Long
    Public DateCreated As Date
    Public UpdatedByID As Long
    Public DateUpdated As Date
    Public TransitDays As Decimal = 0D
    ''' <summary>
    ''' Populate_TMS_SubcontractorZoneLines clears and refills this list from the table.
    ''' </summary>
    Public Lines As New List(Of cls_TMS_SubcontractorZoneLine)

    Public _bSuburbListChanged As Boolean = False
    Public _ImportErrors As String
End Class
