Imports DBConnector

Public Class cls_AreaToArea
    Public ID As Long               'The unique ID number of the AreaToArea Record
    Public SenderAreaID As Long     'The AreaToArea Sender AreaID
    Public ReceiverAreaID As Long   'The AreaToArea Receiver AreaID
    ''' <summary>
    ''' New records default to reciprocal and active unless set otherwise.
    ''' </summary>
    Public ReciprocalFlag As YesNoType = YesNoType.Yes
    Public ChargeZoneID As Long
    Public NumberKMs As Double
    Public NumberHours As Double
    Public Active As YesNoType = YesNoType.Yes
    Public DateCreated As Date          'Date this Record was created
    Public CreatedByID As Long          'The ID of the User who created this Record
    Public DateUpdated As Date          'Date this Record was last updated
    Public UpdatedByID As Long          'The ID of the User who updated this Record

    ''' <summary>
    ''' Not created here; it stays Nothing until assigned, so Add fails on a fresh instance.
    ''' </summary>
    Public Customers As List(Of cls_AreaToAreaCustomer)

    ''' <summary>
    ''' Code and description fields for the sender area, receiver area and charge zone referenced by
    ''' the IDs above.
    ''' </summary>
    Public _SenderAreaCode As String
    Public _SenderAreaDesc As String
    Public _ReceiverAreaCode As String
    Public _ReceiverAreaDesc As String

    Public _ChargeZoneCode As String
    Public _ChargeZoneDesc As String
End Class
