Imports DBConnector
Imports ICS_Security.cls_ICSSecurity
Imports ManageParameters
Imports CommonLibrary.IFMessage
Imports ICS_Enums.ICSEnums

''' <summary>
''' One incidental cost booked against a vehicle and a manifest, with an amount and a transaction
''' date.
''' </summary>
Public Class cls_TMS_Incidental

    Public ID As Long										        'ID as integer
    Public IncidentalNo As String = ""								'IncidentalNo varchar(10)
    Public TypeID As Long									        'TypeID as integer
    Public FleetID As Long								            'FleetID as FullID Ref cls_Fleet
    Public ManifestID As Long										'ManifestID as FullID Ref cls_Manifest
    ''' <summary>
    ''' Defaults to Local, so a record that never sets the job type carries Local alongside its
    ''' ManifestID.
    ''' </summary>
    Public ManifestJobType As e_ManifestJobType = e_ManifestJobType.Local  'e_tas_ManifestJobType
    Public TransactionDate As Date							        'TransactionDate smalldatetime
    ''' <summary>
    ''' Amount is a Double for a money column, and Double cannot hold most cent values exactly.
    ''' </summary>
    Public Amount As Double									        'Amount money
    Public Reference As String = ""									'Reference varchar(25)
    Public Comments As String = ""							        'Comments varchar(max)
    Public EnteredByID As Long								        'EnteredByID as int
    Public LastUpdatedByID As Long							        'LastUpdatedByID as int
    Public LastUpdated As Date								        'LastUpdated datetime
    Public Deleted As YesNoType = YesNoType.No 'Deleted char(1)
End Class
