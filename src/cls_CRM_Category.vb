''' <summary>
''' Holds one CRM category record: its code, description, active flag (Yes by default) and
''' last-update audit fields, plus a list of function-group links that starts as an empty list
''' rather than Nothing.
''' </summary>
Public Class cls_CRM_Category

    '*******************************************************************
    '*  cls_CRM_Category class
    '*******************************************************************

    '   [ID]
    ',[Code]
    ',[Description]
    ',[Active]
    ',[LastUpdated]
    ',[LastUpdatedBy]

    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public LastUpdated As Date
    Public LastUpdatedBy As Long

    Public FunctionGroup As List(Of cls_CRM_Category_FunctionGroup) = New List(Of cls_CRM_Category_FunctionGroup)

End Class
