' Carries one equipment record's fields; text fields start empty rather than Nothing, and Active
' defaults to Yes.
Imports System.Drawing

Public Class cls_FML_Equipment
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public Model As String = ""
    Public Serial As String = ""
    Public PartNumber As String = ""
    Public Manufacturer As String = ""
    Public WarehouseID As Long
    Public WorkCentreID As Long
    Public PurchaseDate As Date
    Public EquipImage As Image
    Public GeneralPropSetID As Long
    Public TestingQuSetID As Long
    Public DateCreated As Date
    Public CreatedByID As Long
    Public LastUpdated As Date
    Public UpdatedByID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    Public _ImageHasChanged As Boolean
    Public _EquipImage As Image
    ''' <summary>
    ''' SaveEquipProperty copies ID and GeneralPropSetID into this set before saving it and its
    ''' lines.
    ''' </summary>
    Public _Properties As New cls_FML_EquipProperty
End Class
