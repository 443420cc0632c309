''' <summary>
''' Holds one formula-to-product link with wastage and default flag; Clone returns a field-by-field
''' copy, or a blank instance if copying throws.
''' </summary>
Public Class cls_FML_FormulaProduct
 
    Public ID As Long
    Public ProductID As Long
    Public FormulaID As Long
    Public IsDefault As Integer
    Public Wastage As Decimal


    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FML_FormulaProduct

        Dim typClone As New cls_FML_FormulaProduct

        Try
            typClone = DirectCast(Me.MemberwiseClone, cls_FML_FormulaProduct)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typClone
    End Function


End Class
