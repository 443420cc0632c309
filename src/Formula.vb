''' <summary>
''' Codes of the formula costing.
''' </summary>
Public Class Formula
    ''' <summary>
    ''' The pricing method argument of dbo.GetFormulaCosts: cost the ingredients at the
    ''' product cost, or at the customer's price.
    ''' </summary>
    Public Enum FML_PricingMethod
        FML_PRODUCT_COST = 0
        FML_CUSTOMER_PRICE = 1
    End Enum
End Class
