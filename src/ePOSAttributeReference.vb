''' <summary>
''' The kind of point-of-sale screen object an attribute belongs to.
''' </summary>
Public Enum ePOSAttributeReference
    POS_Group = 1
    POS_Product = 2
    POS_Function = 3
    POS_Label = 4
    POS_Textbox = 5
    POS_Image = 6
    POS_Grid = 7
    POS_TreeList = 8
End Enum
