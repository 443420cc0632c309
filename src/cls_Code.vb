' cls_Code holds one code row: its ID, Code, Description and owning ParamID. It can be filled from
' explicit values, copied from another instance field by field, or read from a DataRow with ID,
' Code, Description and ParamID columns.
Imports CentralHandlerLibrary.Handler
Imports ICS_Security
Imports ManageParameters
Imports DBConnector

Public Class cls_Code

#Region "Properties"
    Public Property ID As Long
    Public Property Code As String
    Public Property Description As String
    Public Property ParamID As Long

    Public Sub SetValues(ByVal iID As Long, ByVal sCode As String, ByVal sDescription As String, ByVal lParamID As Long)
        ID = iID
        Code = sCode
        Description = sDescription
        ParamID = lParamID

    End Sub
    ''' <summary>
    ''' Copies each value, so later reassigning a property on either instance leaves the other
    ''' unchanged.
    ''' </summary>
    Public Sub SetValues(ByVal clsClone As cls_Code)
        ID = clsClone.ID
        Code = clsClone.Code
        Description = clsClone.Description
        ParamID = clsClone.ParamID
    End Sub

    ''' <summary>
    ''' The column values are converted to the property types by implicit conversion.
    ''' </summary>
    Public Sub SetValues(ByVal drw_Param As DataRow)
        ID = drw_Param.Item("ID")
        Code = drw_Param.Item("Code")
        Description = drw_Param.Item("Description")
        ParamID = drw_Param.Item("ParamID")

    End Sub

#End Region

End Class
