''' <summary>
''' Holds one line of a formula, with keys to the formula, parent line, product and unit, plus
''' quantity and flags. Many underscore-prefixed fields follow that carry product, unit,
''' sub-formula, cost and target-amount values alongside the keys. Clone copies every field value
''' for independent editing.
''' </summary>
Public Class cls_FML_FormulaLine
	
    Public ID As Long
    Public FormulaID As Long
    Public ParentID As Long
    Public TopLevel As Long
    Public SortingPosition As Integer
    Public MixHeading As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public MixName As String = ""
    Public ProductID As Long
    Public Quantity As Decimal
    Public UOMID As Long
    Public Level As Integer
    Public OtherFormulaID As Long
    Public IsPackaging As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public IsPrePack As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ParentProductID As Long

    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _IsMakeItem As Boolean
    Public _UOMCode As String = ""
    Public _UOMDesc As String = ""
    Public _PackGroupDesc As String = ""
    Public _DGClassDesc As String = ""
    Public _UNIDNumber As String = ""
    Public _EPGNumber As String = ""
    Public _HazChem As String = ""
    Public _SpecificGravity As Decimal
    Public _NonInventory As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public _Wastage As Decimal
    Public _SOH_UOMID As Long
    ''' <summary>
    ''' These conversion quantities, like _ProductGroupID below, start at -1 rather than 0, so code
    ''' testing them sees -1 until a value is assigned.
    ''' </summary>
    Public _SOHConversionQty As Decimal = -1
    Public _Storage_UOMID As Long
    Public _StorageConversionQty As Decimal = -1
    Public _TargetConversionQty As Decimal = -1
    Public _LitreConversionQty As Decimal = -1
    Public _TraceabilityID As Long
    Public _ProductShortDesc As String = ""

    Public _IsAddedFormula As Boolean
    Public _OtherFormulaVersion As Integer
    Public _OtherFormulaNodeID As Long
    Public _OtherFormulaCode As String = ""
    Public _OtherFormulaDesc As String = ""
    Public _FormulaQty As Decimal
    Public _FormulaUOMID As Long
    Public _FormulaVersion As Integer
    Public _OrigQuantity As Decimal
    ''' <summary>
    ''' The only string field without an initializer, so it starts as Nothing while every other
    ''' string starts empty.
    ''' </summary>
    Public _ParentMixName As String
    Public _DefaultFormulaID As Long
    Public _OrigID As Long
    Public _ParentMultiplyer As Decimal
    Public _ProductGroupID As Long = -1
    Public _FormulaCode As String = ""
    Public _UnitCost As Decimal
    Public _CountryOfOrigin As String = ""
    Public _IsPrototypeFlag As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public _IsLastLineOfFormula As Boolean
    Public _dTargetAmount As Decimal
    Public _dDeclaredAmount As Decimal
    Public _lTargetUOMID As Long
    Public _dProdTargetAmount As Decimal
    Public _dProdDeclaredAmount As Decimal

    Public _IsConsumable As Boolean
    Public _IsParentPackaging As Boolean
    Public _IsParentPrePack As Boolean

    ''' <summary>
    ''' MemberwiseClone copies every field value as it stands, and reassigning any field on either
    ''' object afterwards leaves the other unchanged. The blank instance created first is returned
    ''' only if the clone call throws.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FML_FormulaLine

        Dim typClone As New cls_FML_FormulaLine

        Try
            typClone = DirectCast(Me.MemberwiseClone, cls_FML_FormulaLine)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typClone
    End Function

End Class
