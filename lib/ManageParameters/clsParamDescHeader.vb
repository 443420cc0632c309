''' <summary>
''' One row of ParamDescHeader: a parameter list (ParamName, matching PARAM.Param) and what it is for.
''' Its fields are described by clsParamDescField rows.
''' </summary>
<Serializable>
Public Class clsParamDescHeader
    Public Property ID As Long
    Public Property ParamName As String = ""
    Public Property Description As String = ""
End Class
