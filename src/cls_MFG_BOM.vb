''' <summary>
''' Holds one BOM header and its process lines as plain public fields with no behaviour, while
''' cls_MFG_BOMProcess holds one line's stored values, underscore-prefixed flags and looked-up
''' display and cost values. The header reaches its lines through the Processes array, and each line
''' points back to a header through BOMID. The only method, Clone, returns a field-by-field copy of
''' a line.
''' </summary>
Public Class cls_MFG_BOM
    Public ID As Long
    Public Name As String = ""
    Public TypeID As Long
    Public ProductID As Long
    Public Version As Integer
    Public DefaultEntry As Integer
    Public Drawing As String = ""
    Public DrawingReference As String = ""
    Public Notes As String = ""
    Public YearText As String = ""
    Public LastUpdated As DateTime
    ''' <summary>
    ''' A new header starts as Active = Yes unless the caller sets it otherwise.
    ''' </summary>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    ''' <summary>
    ''' There is no initializer, so the array stays Nothing until it is assigned, and callers must
    ''' check for Nothing before looping over it.
    ''' </summary>
    Public Processes() As DBStructure.cls_MFG_BOMProcess

    'hacks for routings
    Public _OriginalID As Long
    Public _OriginalVersion As Integer
    Public _IncludedInRouting As Boolean
    Public _CopyRouting As Boolean
    Public _ExistRoutingID As Long
    Public _ExistRoutingIssueNo As String = ""
    Public _MakeOldInactive As Boolean
    Public _ProductImage As System.Drawing.Image
    Public _MakeNewVersion As Boolean

    'replace where used hacks
    Public _ReplaceWhereUsed As Boolean = False
    'added to fix bug with customer specific products
    Public _ProductCustomerID As Long
    Public _ProductCustomerParentID As Long
End Class

Public Class cls_MFG_BOMProcess
    Public ID As Long
    Public BOMID As Long
    Public OtherBOMID As Long
    Public ParentID As Long
    Public StatusID As Long
    Public TopLevel As Long
    Public SortingPosition As Long
    Public ProductID As Long
    Public Quantity As Decimal
    Public UOMID As Long
    Public Level As Integer
    Public DebitAssemblyOnly As DBConnector.YesNoType
    Public WorkCentreID As Long
    Public DrawingReference As String = ""
    Public UnitLength As Decimal = 0
    Public UnitWidth As Decimal = 0
    Public UnitCount As Decimal = 0
    Public SOHQuantity As Decimal
    Public OtherBOMName As String = ""
    Public IsAddedProduct As Integer
    Public ReplaceProductID As Integer
    Public AppliedToSubJobID As Long

    ''' <summary>
    ''' Assigning Nothing to a value type gives its default, so these fields start at 0, exactly as
    ''' if they had no initializer, and a stored zero can't be told from an unset field.
    ''' </summary>
    Public ExpectedBinID As Long = Nothing
    Public ExpectedQtyToPick As Decimal = Nothing
    Public ExpectedStockDate As Date
    Public ReplenIsManual As DBConnector.YesNoType
    Public ReplenishMethodID As Long = Nothing
    Public WastagePercentApplied As Decimal = Nothing
    Public OriginalProductID As Long = Nothing
    Public SubstituteProductColourObjectID As Long = Nothing
    ''' <summary>
    ''' Nothing here gives the enum's zero value, which is not necessarily Yes or No.
    ''' </summary>
    Public ApplyProductGrainOrientation As DBConnector.YesNoType = Nothing
    Public BOMProcessID As Long = Nothing


    'flags
    Public _IsNew As Boolean   'a hack that an added line is new
    Public _IsAddedBOM As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public _ParentDebitAssemblyOnly As Boolean
    Public _IsDeleted As Boolean

    'handy bits
    Public _OtherBOMNodeID As Long
    Public _OtherBOMVersion As Integer
    Public _WorkCentreCode As String = ""
    Public _WorkCentreDescription As String = ""
    Public _HasChildren As Boolean
    Public _UOMCode As String = ""
    Public _UOMDescription As String = ""
    Public _Description As String = ""
    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _ProductNonInventory As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public _ProductMakeItem As Integer
    Public _ProductBuyItem As Integer
    Public _ParentMultiplier As Integer
    Public _SOH_UOMID As Long
    Public _LastPurchaseCost As Decimal
    Public _LastLabourCost As Decimal
    Public _LastOverheadCost As Decimal
    Public _LastMaterialCost As Decimal
    Public _LastExternalProcCost As Decimal
    Public _ProductWastagePercent As Decimal = Nothing
    Public _SubstituteProductColourObjectID As Long = Nothing
    Public _useMFGProductGrainOrientation As DBConnector.YesNoType = Nothing


    ''' <summary>
    ''' MemberwiseClone copies every field, and all of them are value types or strings, so assigning
    ''' a field on the copy leaves the original line unchanged.
    ''' </summary>
    Public Function Clone() As DBStructure.cls_MFG_BOMProcess
        'quick and dirty tactic to clone a class
        Return CType(MemberwiseClone(), DBStructure.cls_MFG_BOMProcess)
    End Function

End Class
