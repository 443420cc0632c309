''' <summary>
''' Plain field holders with no behaviour. cls_MFG_FloorPlan carries one MFG_FloorPlan row between
''' clsMFGFloorPlan's SQL builders and Populate_MFG_FloorPlan. cls_MFG_Chassis holds the same audit
''' fields plus numeric links to other records.
''' </summary>
Public Class cls_MFG_Chassis
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public ProductID As Long
    Public StatusID As Long
    Public JobID As Long
    Public SalesOrderLineID As Long
    Public PlyColourID As Long
    Public CushionColourID As Long
    Public Awning As Integer
    Public ChassisTypeID As Long
        Public Active As Integer
    Public Notes As String = ""
    Public CreatedBy As Long
    Public CreatedDate As DateTime
    Public LastUpdatedBy As Long
    Public LastUpdatedDate As DateTime

End Class

''' <summary>
''' String fields start empty rather than Nothing, so an unset object still yields text values for
''' the SQL builders.
''' </summary>
Public Class cls_MFG_FloorPlan
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public SecondDescription As String = ""
        Public Active As Integer
    Public Notes As String = ""
    Public CreatedBy As Long
    Public CreatedDate As DateTime
    Public LastUpdatedBy As Long
    Public LastUpdatedDate As DateTime

End Class
