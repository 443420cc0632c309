' Holds a storage unit's settings and its carriage lines as plain public fields with no behaviour.
' A unit keeps its lines in StorageUnitLines, and each line refers back to a unit through
' StorageUnitID.
Imports DBConnector

#Region "Storage Units"

Public Class cls_RMS_StorageUnit

    Public ID As Long
    ''' <summary>
    ''' Text fields start as empty strings, so reading them before they are set gives "" rather than
    ''' Nothing.
    ''' </summary>
    Public Code As String = ""
    Public Description As String = ""
    Public WarehouseID As Long

    Public LocalPort As String = ""

    Public RemoteIPAddress As String = ""
    Public RemotePort As Integer

    Public Carriages As Integer

    Public Notes As String = ""
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As Date
    Public LastUpdatedBy As Long
    Public Split As YesNoType = YesNoType.No
    Public StartCarriage As Integer
    Public LockedCount As Integer
    Public CarriageLocked As Integer
    Public AisleOpen As Integer
    Public ConnectionMessage As YesNoType = YesNoType.Yes
    Public SecureUnit As YesNoType = YesNoType.Yes

    ''' <summary>
    ''' The list is created with each unit, so lines can be added without a null check.
    ''' </summary>
    Public StorageUnitLines As New List(Of cls_RMS_StorageUnitLines)

End Class

Public Class cls_RMS_StorageUnitLines

    Public ID As Long
    ''' <summary>
    ''' Nothing here keeps this in step with the unit whose list holds the line.
    ''' </summary>
    Public StorageUnitID As Long
    Public CarriageNo As Integer
    Public CarriageType As eRMS_CarriageType
    Public AisleNo As Integer
    Public Available As YesNoType = YesNoType.Yes

End Class

#End Region
