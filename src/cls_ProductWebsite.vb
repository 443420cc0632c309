''' <summary>
''' Links a product to one website Param entry. The keys here are Integer, not Long.
''' </summary>
Public Class cls_ProductWebsite
    Public ID As Integer            'PK
    Public ProductID As Integer     'FK:[Product(ID)]
    Public WebsiteID As Integer     'FK:[Param(ID)] WHERE [Param]='WEBSITE'
End Class
