' Declares plain data holders with public fields for the asset-management records that the SQL
' builders read. Text fields start as empty strings and yes/no flags start at No, except a
' product's Active flag, which starts at Yes. So a freshly created object already holds a value
' for each field it declares.
Imports DBConnector

#Region "Asset Management"

Public Class cls_AMS_Depreciation
    Public ID As Long
    Public AssetID As Long

    Public TranDate As Date

    Public DeprDate As Date

    Public GLYearID As Long

    Public GLPeriodID As Long

    Public BookDepr As Double

    Public BookOverride As YesNoType = YesNoType.No

    Public TaxDepr As Double

    Public TaxOverride As YesNoType = YesNoType.No

    Public IsDistributed As YesNoType = YesNoType.No

    Public UserID As Long


End Class

''' <summary>
''' clsAMS_Product_ML reads only ID, Code, Description, Manufacturer, Brand and Model, and stores ID
''' as AMS_ProductID in the language rows.
''' </summary>
Public Class cls_AMS_Product
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public CategoryID As Long
    Public BookDeprMethodID As Long

    Public BookDeprRate As Double

    Public BookDeprYears As Double
    Public TaxDeprMethodID As Long
    Public TaxDeprRate As Double

    Public TaxDeprYears As Double
    Public TaxSameAsBook As YesNoType = YesNoType.No

    Public GLAccountID As Long
    Public SupplierID As Long
    Public Manufacturer As String = ""
    Public Brand As String = ""
    Public Model As String = ""
    Public CreatedDate As Date
    Public LastUpdated As Date
    Public LastUserID As Long
    Public Active As YesNoType = YesNoType.Yes

End Class

''' <summary>
''' GetSQL_Insert_AMS_Transaction reads this class and stores its ID in the [AssetID] column,
''' writing neither AssetID nor GLAccountID.
''' </summary>
Public Class cls_AMS_Transaction
    Public ID As Long
    Public TypeID As Long
    Public TranDate As Date
    Public AssetID As Long
    Public ParentID As Long
    Public ProductID As Long
    Public LocationID As Long
    Public DepartmentID As Long
    Public GLLocationID As Long
    Public GLAccountID As Long
    Public PurchaseDate As Date
    Public PurchaseCost As Double
    Public ResidualValue As Double
    Public BookDeprMethodID As Long
    Public BookDeprRate As Double
    Public BookDeprStartDate As Date
    Public BookDeprEndDate As Date
    Public BookDeprInitial As Double
    Public TaxDeprMethodID As Long
    Public TaxDeprRate As Double
    Public TaxDeprStartDate As Date
    Public TaxDeprEndDate As Date
    Public TaxDeprInitial As Double
    Public UserID As Long
End Class

#End Region
