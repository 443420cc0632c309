' Holds one asset record as public fields: identity, placement, purchase and disposal values, and
' separate book and tax depreciation settings. It also carries underscore-prefixed working values.
Imports ICS_Enums
Public Class cls_AMS_Asset
    Public ID As Long
    ''' <summary>
    ''' Strings start as empty text, so they are never Nothing on a new instance.
    ''' </summary>
    Public AssetNo As String = ""
    Public ParentID As Long
    Public ProductID As Long
    Public LocationID As Long
    Public DepartmentID As Long
    Public GLLocationID As Long
    Public GLAccountID As Long
    Public PurchaseDate As DateTime
    Public PurchaseCost As Double
    Public ResidualValue As Double
    Public DisposalDate As DateTime
    Public DisposalValue As Double
    Public BookDeprMethodID As Long
    Public BookDeprRate As Double
    Public BookDeprStartDate As DateTime
    Public BookDeprEndDate As DateTime
    Public BookDeprInitial As Double
    Public BookDeprYTDInitial As Double
    ''' <summary>
    ''' Defaults to No, so tax settings stand apart from book settings unless set otherwise.
    ''' </summary>
    Public TaxSameAsBook As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public TaxDeprMethodID As Long
    Public TaxDeprRate As Double
    Public TaxDeprStartDate As DateTime
    Public TaxDeprEndDate As DateTime
    Public TaxDeprInitial As Double
    Public TaxDeprYTDInitial As Double
    Public Barcode As String = ""
    Public SerialNo1 As String = ""
    Public SerialNo2 As String = ""
    Public Notes As String = ""
    Public CreatedDate As DateTime
    Public LastUpdated As DateTime
    Public LastUserID As Long

    Public _ManualAssetNo As Boolean
    Public _SubAssetNo As String = ""
    Public _SubAssetID As Long
    Public _OriginalParentID As Long
    Public _HasDepreciation As Boolean
    ''' <summary>
    ''' Created with each asset, so it is never Nothing on a new instance.
    ''' </summary>
    Public _InitialDepr As New cls_AMS_Depreciation

    Public _Disposed As Boolean
    Public _LastDeprDate As DateTime

    Public _BookDeprCurrent As Double
    Public _TaxDeprCurrent As Double

    Public _AssetNoPrefix As String = ""
    ''' <summary>
    ''' Starts at 1 rather than 0.
    ''' </summary>
    Public _InsertMultiple As Integer = 1

End Class
