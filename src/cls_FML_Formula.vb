''' <summary>
''' A formula with its lines, products, wastage and costs. The lists start empty, not Nothing.
''' </summary>
Public Class cls_FML_Formula
	
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
	Public Version As Integer
    Public DefaultEntry As Integer
	Public Notes As String = ""
	Public LastUpdated As Date
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public AdvisoryMessage As String = ""

	Public SpecificGravity As Double
	Public UOMID As Long
	Public BaseQty As Double
	Public TheoreticalLoss As Double

	Public ProductID As Long

    'Flag recording whether the formula is a prototype or not.
    Public IsPrototypeFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    ' Flag recording whether the formula should reprocess the products that use this formula.
    Public ReProcessingFlag As DBConnector.YesNoType = DBConnector.YesNoType.No

    'work arround field
    Public _DefaultProductID As Long

    Public _OriginalID As Long
    Public _OriginalVersion As Integer
    Public FormulaLines As New List(Of cls_FML_FormulaLine)
    Public FormulaProducts As New List(Of cls_FML_FormulaProduct)
    Public FormulaWastage As New List(Of cls_FML_Wastage)
    Public FormulaCosts As New List(Of cls_FML_FormulaCost)
    Public UpdateProductCost As New cls_UpdateProductCost

    'Flag recording whether the formula is inclued in a procedure
    Public _IncludedInProcedure As Boolean
    'Flag recording whether the formula is inclued in a Batch Card
    Public _IncludedInBatchCard As Boolean
    'Flag recording whether the existing procedure is copied to the new formula
    Public _CopyProcedure As Boolean
    'Existing procedure ID when copy required
    Public _ExistProcedureID As Long
    'Flag recording whether the existing formula is made inactive
    Public _MakeOldInactive As Boolean
    'Flag recording whether the existing FM work centers are copied to the newversion of the formula
    Public _CopyOldFMWorkCentre As Boolean
    'Flag recording whether the formula is a new version.
    Public _MakeNewVersion As Boolean
    'Temporary holding
    Public _UOMCode As String = ""
    'Work around for clearing the prototype exist flag
    Public _ClearPrototypeFlag As Boolean

    ''' <summary>
    ''' MemberwiseClone shares list references with the original. Only FormulaLines and
    ''' FormulaProducts are replaced with new lists of cloned items. FormulaWastage, FormulaCosts
    ''' and UpdateProductCost stay shared, so changes made through the clone also show in the
    ''' original.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FML_Formula


        ' This runs outside the Try, so an exception here reaches the caller instead of the
        ' handler.
        Dim typClone As cls_FML_Formula = DirectCast(Me.MemberwiseClone, cls_FML_Formula)

        Try
            'define only classes that do not cloned with Whatever clone gives you
            With typClone

                .FormulaLines = New List(Of cls_FML_FormulaLine)
                For Each FormulaLine As cls_FML_FormulaLine In Me.FormulaLines
                    .FormulaLines.Add(FormulaLine.Clone(typConnection))
                Next

                .FormulaProducts = New List(Of cls_FML_FormulaProduct)
                For Each FormulaProduct As cls_FML_FormulaProduct In Me.FormulaProducts
                    .FormulaProducts.Add(FormulaProduct.Clone(typConnection))
                Next


            End With

        Catch ex As Exception
            ' After an exception part-way through, the returned clone may still share or only
            ' partly fill its lists.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typClone
    End Function

End Class
