' Groups a product, formula, quantity and unit-of-measure selection into public fields, with no
' logic of its own.
Imports VB = Microsoft.VisualBasic
Imports System
Imports ICS.Windows.Forms.AdvancedTextBox
Imports CentralHandlerLibrary
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports System.Web


Public Class cls_FormulaPrintCriteria
    Public ProductID As Long
    Public FormulaID As Long
    Public Quantity As Decimal
    Public UOMID As Long
    ''' <summary>
    ''' Starts as Nothing, so callers must check or assign it before use.
    ''' </summary>
    Public Formula As cls_FML_Formula = Nothing
    Public _UOMCode As String = ""
    Public _UOMDesc As String = ""
End Class
