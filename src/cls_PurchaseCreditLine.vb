' Plain data holder for one purchase credit line, tied to its credit by PurchaseCreditID and
' carrying quantities, costs, tax and totals; it has no behaviour of its own.
Imports DBConnector

Public Class cls_PurchaseCreditLine
    Public ID As Long
    Public LineNumber As String = ""
    Public PurchaseCreditID As Long
    Public ProductID As Long
    Public ProductUOMID As Long
    Public PurchaseCategoryID As Long
    Public QtyCredited As Double
    Public SOHQtyCredited As Double
    Public QtyDespatched As Double
    Public SOHQtyDespatched As Double
    Public UnitCost As Double
    Public LineExtendedCost As Double

    Public Tax As Double
    Public LineTotal As Double
    Public TaxID As Long
    Public Notes As String = ""
    Public ManualPrice As Integer

    ''' <summary>
    ''' Created empty with each line, so batch details can be added without first creating the list.
    ''' </summary>
    Public BatchDetailLines As New List(Of cls_PurchaseCreditBatchDetail)

    Public _OrigProductID As Long
    Public _TraceabilityID As Long
    Public _NonInventory As YesNoType = YesNoType.No
    Public _IsDeleted As Boolean
    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _ProductUOMCode As String = ""
End Class
