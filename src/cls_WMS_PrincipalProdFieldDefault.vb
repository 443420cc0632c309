''' <summary>
''' Holds one default value for one product field of a principal.
''' </summary>
Public Class cls_WMS_PrincipalProdFieldDefault
    Public ID As Long
    Public PrincipalID As Long
    Public FieldID As Long
    Public ValueID As Long

    Public _FieldEnum As ePrincipalProductDefaultFieldType
End Class
