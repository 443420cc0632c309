''' <summary>
''' Holds one link between a CRM category and a function group, stored as their two IDs, along with
''' the link's own row ID.
''' </summary>
Public Class cls_CRM_Category_FunctionGroup

    '*******************************************************************
    '*  cls_CRM_Category_FunctionGroup class
    '*******************************************************************

    '    [ID]
    '   ,[CategoryID]
    '   ,[FunctionGroupID]

    Public ID As Long
    Public CRM_CategoryID As Long
    Public FunctionGroupID As Long

End Class
