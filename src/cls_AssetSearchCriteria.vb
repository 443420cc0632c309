''' <summary>
''' Holds asset search filters: category, product, location, department, GL IDs, and a purchase-date
''' range with checkbox flags.
''' </summary>
Public Class cls_AssetSearchCriteria
    Public lCategoryID As Long
    Public lProductID As Long
    Public lLocationID As Long
    Public lDepartmentID As Long
    Public lGLLocationID As Long
    Public lGLPeriodID As Long
    Public dtePurchDateFrom As Date
    Public dtePurchDateTo As Date
    Public bPurchDateFromChk As Boolean
    Public bPurchDateToChk As Boolean

End Class
