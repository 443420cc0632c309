Imports DBConnector
Imports ICS_Security.cls_ICSSecurity
Imports ManageParameters
Imports CommonLibrary.IFMessage
Imports ICS_Enums.ICSEnums

''' <summary>
''' Availability of one vehicle on a single AvailDate, with the depot, product and vehicle type it
''' applies to and a reason.
''' </summary>
Public Class cls_FleetAvailable
    Public ID As Long						'ID as integer
    Public FleetID As Long					'FleetID as FullID Ref cls_Fleet
    Public AvailDate As Date				'AvailDate smalldatetime
    Public OperDepotID As Long				'OperDepotID as FullID Ref cls_Location
    Public ProductID As Long				'ProductID as FullID Ref cls_WMS_ProductInfo
    Public VehicleTypeID As Long			'VehicleTypeID as integer
    Public AvailableID As Long				'AvailableID as integer
    ''' <summary>
    ''' The column limits Reason to 500 characters.
    ''' </summary>
    Public Reason As String = ""			'Reason varchar(500)
    Public FromID As Long					'FromID as FullID
    Public _FromDate As Date
    Public _ToDate As Date
End Class
