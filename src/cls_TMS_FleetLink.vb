Imports DBConnector
Imports ICS_Security.cls_ICSSecurity
Imports ManageParameters
Imports CommonLibrary.IFMessage
Imports ICS_Enums.ICSEnums

''' <summary>
''' A named group of vehicles. FleetLinkLines is Nothing until an array is assigned, so check it
''' before looping.
''' </summary>
Public Class cls_FleetLink
    Public ID As Long								'ID as integer
    Public Code As String = ""					    'Code as varchar(20)
    Public Description As String = ""				'Description as varchar(50)
    Public Active As YesNoType = YesNoType.Yes   	'Active as char(1)
    Public FleetLinkLines() As cls_FleetLinkLine
End Class

''' <summary>
''' Ties one FleetID to the FleetLinkID of its group.
''' </summary>
Public Class cls_FleetLinkLine
    Public ID As Long								'ID as integer
    Public FleetID As Long						    'FleetID ad FullID. Ref cls_TMS_Fleet
    Public FleetLinkID As Long						'FleetLinkID as integer
End Class
