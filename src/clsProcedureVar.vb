''' <summary>
''' Values of the procedure (product search) screens.
''' </summary>
Public Class clsProcedureVar
    ''' <summary>Which products a product search shows (its second search value).</summary>
    Public Enum PRODUCT_TO_SHOW
        NON_INVENTORY_ITEMS = 1
        MAKE_ITEMS = 2
        BUY_ITEMS = 3
        NON_SALEABLE_ITEMS = 4
    End Enum
End Class
