''' <summary>
''' Holds a stock reorder header: product, group, department, supplier and warehouse filters,
''' replenishment and template settings, and the generated lines. The Yes/No settings default to No,
''' except Active, which defaults to Yes.
''' </summary>
Public Class cls_StockReOrder

    Public ID As Long
    Public StockReOrderNo As String = ""
    Public SupplierID As Long
    Public WarehouseID As Long
    Public PrincipalID As Long
    Public UserID As Long
    Public LastUpdated As Date
    Public ProductID As Long
    Public ProductGroupID As Long
    Public ProductTypeID As Long
    Public ReportGroupID As Long
    Public ServiceJobID As Long

    Public DepartmentID As Long
    Public IncludeChildDepartmentsFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ProductStyleID As Long

    Public IsReplenishFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public SourceWarehouseID As Long
    Public IncludeOnlySourceAvailQty As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public PurchaseOrderID As Long

    ''' <summary>
    ''' A header flagged as a template can be pointed to by other headers through TemplateID.
    ''' </summary>
    Public IsTemplate As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public TemplateID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public Description As String = ""

    Public DateEntered As Date
    Public EnteredByID As Long
    Public StatusID As Long
    Public DateGenerated As Date

    Public IncludeZeroReOrder As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ReplenishToMax As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public AllocateOverMax As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public UseShippingUOMFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ActiveStockOnly As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public _MultipleWarehouses As Boolean
    Public _MultipleProducts As Boolean
    Public _MultipleSuppliers As Boolean
    Public _MultipleDepartments As Boolean

    Public Warehouses As New List(Of cls_StockReOrderWarehouse)
    Public MultipleDocuments As New List(Of cls_StockReOrderDocuments)

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so a loop over the lines of a new header runs
    ''' zero times instead of failing.
    ''' </summary>
    Public StockReOrderLines() As cls_StockReOrderLine = {}

End Class
