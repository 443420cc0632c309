''' <summary>
''' Holds one product's custom field values as a list of numbered entries.
''' </summary>
Public Class cls_ProductCustomFields
    Public ID As Long 'PK
    Public ProductID As Long 'FK:[Product(ID)]
    Public CustomFieldValues As New List(Of cls_ProductCustomField) '0 to Product.NumberOfCustomFields
End Class
