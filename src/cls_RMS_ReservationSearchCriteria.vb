' Holds the filter values for a reservation search: reservation, record and parent IDs, a date
' range, and status IDs to compare against.
Imports DBConnector

Public Class cls_RMS_ReservationSearchCriteria
    Public lReservationID As Long
    Public lRecordID As Long
    Public lParentID As Long
    Public dteFromDate As Date
    Public dteToDate As Date
    Public lResStatusID_Active As Long
    Public lResStatusID_SignedOut As Long
    Public lRecStatusID_Destroyed As Long

End Class
