''' <summary>
''' Plain data holders with public fields and no methods, which carry depreciation figures between
''' loading, calculation and saving code. Several share the same purchase, residual, accumulated and
''' date fields in different combinations. cls_SumDepreciation is the one filled by
''' Populate_SumDepreciation and adjusted by Get_AMS_SumDepreciation.
''' </summary>
Public Class cls_DepreciationValues

    ' DataBase fields
    Public BookDeprAccum As Double
    Public BookDeprYTD As Double
    Public BookDeprCalc As Double
    Public BookDeprMethod As Integer
    Public BookDeprManual As Boolean
    Public TaxDeprAccum As Double
    Public TaxDeprYTD As Double
    Public TaxDeprCalc As Double
    Public TaxDeprMethod As Integer
    Public TaxDeprManual As Boolean
    Public LastDeprDate As Date

    ' Additional fields
    Public GLYearStartDate As Date
    Public GLYearEndDate As Date
    ''' <summary>
    ''' Declared without New, so it is Nothing until a caller assigns a calendar object.
    ''' </summary>
    Public Period As cls_FMS_GL_Calendar
End Class

Public Class cls_StraightLine

    ' Database fields
    Public PurchaseValue As Double
    Public ResidualValue As Double
    Public AccumDepr As Double
    Public DeprDate As Date
    Public LastDeprDate As Date
    Public DeprDateEnd As Date

End Class

Public Class cls_DecliningBalance

    ' Database fields 
    Public PurchaseValue As Double
    Public ResidualValue As Double
    Public AccumDepr As Double
    Public YTDDepr As Double
    Public DeprRate As Double
    Public DeprDate As Date
    Public LastDeprDate As Date
    Public DeprDateEnd As Date
    Public GLYearID As Long
    Public FinalGLYearID As Long

End Class

Public Class cls_DeprCalcValues

    ' DataBase fields
    Public PurchaseValue As Double
    Public ResidualValue As Double
    Public AccumDepr As Double
    Public InitialDepr As Double
    Public YTDDepr As Double
    Public DeprRate As Double
    Public LastDeprDate As Date
    Public DeprStartDate As Date
    Public DeprEndDate As Date
    ' Additional fields
    Public GLYearStartDate As Date
    Public GLYearEndDate As Date
    Public StartGLYearID As Long
    Public EndGLYearID As Long
    ''' <summary>
    ''' Declared without New, so it must be assigned before its members are used.
    ''' </summary>
    Public Period As cls_FMS_GL_Calendar
End Class

Public Class cls_SumDepreciation

    ' Class Fields
    Public BookDeprAccum As Double
    Public TaxDeprAccum As Double
    ''' <summary>
    ''' Keeps the default Date when no matching row has a DeprDate.
    ''' </summary>
    Public LastDeprDate As Date

End Class
