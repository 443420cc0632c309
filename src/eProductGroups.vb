''' <summary>
''' The NumField1 of a PRODUCT_GROUP parameter row.
''' </summary>
Public Enum eProductGroups
    ConceptProducts = 1
End Enum
