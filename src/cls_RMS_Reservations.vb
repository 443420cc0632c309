''' <summary>
''' Holds one reservation of a record between FromDate and ToDate, with the receiver's name, contact
''' and address details. ParentResID links a reservation to another reservation.
''' </summary>
Public Class cls_RMS_Reservations

    Public ID As Long
    Public RecordID As Long
    Public FromDate As Date
    Public ToDate As Date
    Public ReservedByID As Long
    Public EnteredByID As Long
    Public StatusID As Long
    Public Created As Date
    Public LastUpdated As Date
    Public UserID As Long
    Public ParentResID As Long
    Public ReceiverID As Long
    Public ReceiverAddressID As Long
    ''' <summary>
    ''' This Integer field starts at 1 in every new instance, unlike the ID fields, which start at
    ''' 0.
    ''' </summary>
    Public ReceiverManAddress As Integer = 1
    Public ReceiverName As String = ""
    Public ReceiverContactName As String = ""
    Public ReceiverTelephoneNo As String = ""
    Public ReceiverAreaID As Long
    '----------------------------------------------------------------------
    ' Address fields
    '----------------------------------------------------------------------
    Public ReceiverAddress As New DBStructure.cls_Address

    '----------------------------------------------------------------------
    'Code specific fields
    '----------------------------------------------------------------------
    Public _IsParentReservation As Boolean
    Public _DatesChanged As Boolean

End Class
