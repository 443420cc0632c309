''' <summary>
''' One row of ParamDescField: what one numbered field (FieldType and FieldCounter, e.g. NumField 2)
''' holds in the list of ParamDescHeaderID. A number field that refers to another list names it in
''' RefParamID (a ParamDescHeader ID) or, for another table, in RefNonParamID (a PARAM row whose
''' Description is the table and TextField2 the column).
''' </summary>
<Serializable>
Public Class clsParamDescField
    Public Property ID As Long
    Public Property ParamDescHeaderID As Long
    Public Property FieldType As String = ""
    Public Property FieldCounter As Integer
    Public Property Description As String = ""
    Public Property RefParamID As Long
    Public Property RefNonParamID As Long
End Class
