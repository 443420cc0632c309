''' <summary>
''' Plain data carrier: note type, two typed references and a contact.
''' </summary>
Public Class cls_CRM_Notes_AddDetails
    Public NotesType As CRM_NotesType
    Public TypeReferenceID As Long
    Public DocReferenceType As ReferenceType
    Public DocReferenceID As Long
    Public Contact As String
End Class
